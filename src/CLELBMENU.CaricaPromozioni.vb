' Loads the promotions that apply to a customer sale or to an agent, and decides whether two
' promotions may be used together on one article. CaricaPromozioni first gathers promotions for
' each card type through oCldComm, then merges in customer-specific promotions for one calling
' program, then drops promotions whose use limits are reached and warns about footer promotions.
' CaricaPromozioniAgente does the same gathering by card but tags each row with agent numbers. The
' list of cumulable promotion types is read once and kept in strTipiPromozioneCumulabili for later
' compatibility checks. Errors are either rethrown or raised as remote events, depending on
' GestErrorCallThrow.
Option Strict Off
Option Explicit On

Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLDLBMENU
Imports SytaVan.CLE__APP
Imports SytaVan.CLD__BASE

Partial Public Class CLELBMENU
    Inherits CLE__BASN

    ''' <summary>
    ''' Returns True when the two promotion rows may be used together for article strCodart, and
    ''' False when they conflict. The checks run in order and stop at the first one that passes:
    ''' same promotion code, a cumulable type on the first row, different types, and finally an
    ''' article-level check. If a handled error is not rethrown, the function ends without a Return
    ''' and so yields the Boolean default, False.
    ''' </summary>
    Public Overridable Function CompatibilitaPromozioniPerArticolo(ByVal strDitta As String, ByVal dtrPromo1 As DataRow, ByVal dtrPromo2 As DataRow, ByVal strCodart As String) As Boolean
        Try

            ' A promotion never conflicts with itself, so identical tb_codrepr values pass at
            ' once.
            If NTSCStr(dtrPromo1("tb_codrepr")) = NTSCStr(dtrPromo2("tb_codrepr")) Then
                Return True
            End If

            ' Once filled, the field is never empty again, because the fixed letters below are
            ' always appended. So this method reads the setting at most once.
            If strTipiPromozioneCumulabili = "" Then
                strTipiPromozioneCumulabili = oCldComm.GetSettingBus("BSREPROM", "OPZIONI", ".", "TipiPromozioneCumulabili", " ", ".", " ")
                ' M, N and L are removed even when configured, so they never count as cumulable,
                ' and D, E, O, X, Y and Z are always added. Example: a setting of "AMT" becomes
                ' "AT" and then "ATDEOXYZ".
                strTipiPromozioneCumulabili = strTipiPromozioneCumulabili.Replace("M", "").Replace("N", "").Replace("L", "")
                strTipiPromozioneCumulabili = strTipiPromozioneCumulabili & "DEOXYZ"
            End If

            ' Only the first row's type is tested against the cumulable list.
            If strTipiPromozioneCumulabili.Contains(NTSCStr(dtrPromo1("tb_tipopr"))) Then
                Return True
            End If

            ' Promotions of different types never conflict, so past this point both rows share a
            ' type.
            If NTSCStr(dtrPromo1("tb_tipopr")) <> NTSCStr(dtrPromo2("tb_tipopr")) Then
                Return True
            End If

            ' When both rows have tb_fltutti equal to N, the data layer decides for the single
            ' article. In every other case two promotions of the same type are incompatible.
            If NTSCStr(dtrPromo1("tb_fltutti")) = "N" And NTSCStr(dtrPromo2("tb_fltutti")) = "N" Then
                If oCldComm.ControllaPromoSingoloArticolo(strDitta, dtrPromo1, dtrPromo2, strCodart) Then
                    Return True
                End If
            End If

            Return False

        Catch Err As Exception
            ' The error is either rethrown wrapped or reported through a remote event. In the
            ' second case execution continues past the Try block.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
        End Try
    End Function

    ''' <summary>
    ''' Passes straight through to the data layer. On a handled error it returns Nothing, so callers
    ''' must allow for a missing table.
    ''' </summary>
    Public Overridable Function CaricaContrattiCliente(ByVal strDitta As String, ByVal lConto As Integer, ByVal lCoddest As Integer, ByVal dtDatPromo As Date, ByVal dOraPromo As Decimal) As DataTable
        Try
            Return oCldComm.CaricaContrattiCliente(strDitta, lConto, lCoddest, dtDatPromo, dOraPromo)

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same pass-through as the customer version, keyed by agent instead of customer and
    ''' destination. It also returns Nothing on a handled error.
    ''' </summary>
    Public Overridable Function CaricaContrattiAgente(ByVal strDitta As String, ByVal lAgente As Integer, ByVal dtDatPromo As Date, ByVal dOraPromo As Decimal) As DataTable
        Try
            Return oCldComm.CaricaContrattiAgente(strDitta, lAgente, dtDatPromo, dOraPromo)

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds dttPromo, the promotions valid at dtDataPromo and dOraPromo for the given cards, and
    ''' fills dsPromoOmaggi with usage counts. It returns False as soon as any data load fails. The
    ''' steps must run in this order: card promotions, then the generic fallback, then
    ''' customer-specific promotions, then limit filtering on the merged table.
    ''' </summary>
    Public Overridable Function CaricaPromozioni(ByVal strDitta As String, ByVal strProgChiamante As String, ByVal lConto As Integer, ByVal lCoddest As Integer, ByVal dtDataPromo As Date, ByVal dOraPromo As Decimal, ByVal lTessere() As Integer, ByVal lCodrere As Integer, ByVal lCodstab As Integer, ByVal lCausalePromoPiede As Integer, ByRef dttPromo As DataTable, ByRef dsPromoOmaggi As DataSet) As Boolean
        Try
            Dim dttTipoTessera As DataTable = Nothing
            Dim dttPromoSpec As DataTable = Nothing
            Dim lCodrett As Integer
            Dim dtrTipoTesseraApp As DataRow
            Dim lIdx2 As Integer
            Dim dtcColPromoSpec As DataColumn
            Dim lIdx As Integer
            Dim dtrTipoTessera As DataRow

            ' Resets the ByRef table so that the merge below starts empty and never extends a
            ' table the caller passed in.
            dttPromo = Nothing

            ' With no cards, card code 0 is looked up and the promotions of the first card type
            ' found are loaded straight into dttPromo.
            If IsNothing(lTessere) OrElse lTessere.Length = 0 Then
                'carico promo generiche (x tutti i tipi tessera)
                If Not oCldComm.CaricaTipoTesseraDaTessera(strDitta, 0, dttTipoTessera) Then
                    Return False
                End If
                ' If no card type is found, dttPromo stays Nothing and the generic fallback below
                ' runs.
                If dttTipoTessera.Rows.Count > 0 Then
                    If Not oCldComm.CaricaPromoDaTipoTessera(strDitta, NTSCInt(dttTipoTessera.Rows(0)("tb_codrett")), _
                                                             lCodrere, lCodstab, True, dtDataPromo, dOraPromo, dttPromo) Then
                        Return False
                    End If
                End If
            Else

                ' dttTipoTessera is reused: it first holds the card type, then is overwritten with
                ' that type's promotions.
                For Each lCodrett In lTessere
                    'Carico le promo del tipo tessera del cliente
                    If Not oCldComm.CaricaTipoTesseraDaTessera(strDitta, lCodrett, dttTipoTessera) Then
                        Return False
                    End If

                    If dttTipoTessera.Rows.Count > 0 Then

                        If Not oCldComm.CaricaPromoDaTipoTessera(strDitta, NTSCInt(dttTipoTessera.Rows(0)("tb_codrett")), _
                                                                 lCodrere, lCodstab, True, dtDataPromo, dOraPromo, dttTipoTessera) Then
                            Return False
                        End If

                        If dttTipoTessera.Rows.Count > 0 Then
                            For Each dtrTipoTesseraApp In dttTipoTessera.Rows
                                ' Stores the card code from lTessere in xx_contratto before the
                                ' copy, so the tag travels into dttPromo.
                                dtrTipoTesseraApp.Item("xx_contratto") = lCodrett
                            Next

                            ' The first card with promotions becomes the result by copy, and later
                            ' cards add only codes not yet present, so the earlier card wins on
                            ' duplicates. Example: card A with promotion 5 and card B with
                            ' promotions 5 and 7 give row 5 tagged A and row 7 tagged B.
                            If dttPromo Is Nothing Then
                                dttPromo = dttTipoTessera.Copy()
                            Else
                                For Each dtrTipoTessera In dttTipoTessera.Rows
                                    If dttPromo.Select("tb_codrepr = " & NTSCInt(dtrTipoTessera("tb_codrepr"))).Length = 0 Then
                                        dttPromo.Rows.Add(dtrTipoTessera.ItemArray)
                                    End If
                                Next
                            End If
                        End If

                    End If
                Next
            End If

            ' Fallback when nothing was loaded uses -1 for card type, reason and store, date
            ' 1/1/1900 and time 0. Its Boolean result is not used here.
            If dttPromo Is Nothing Then
                'Carico le promozioni generiche 
                oCldComm.CaricaPromoDaTipoTessera(strDitta, -1, -1, -1, True, #1/1/1900#, 0, dttPromo)
            End If

            ' Customer-specific promotions are merged only when the caller is BEREGSRE.
            If strProgChiamante = "BEREGSRE" Then
                'Se presenti, carico promo specifiche del cliente
                If Not oCldComm.CaricaPromoSpecificheCliente(strDitta, lConto, lCodrere, dtDataPromo, dOraPromo, dttPromoSpec) Then
                    Return False
                End If

                'Inserisco le promo specifiche cliente ed omaggio in quelle giù caricate, solo se non ci sono promo con lo stesso tipo promo
                For lIdx2 = 0 To dttPromoSpec.Rows.Count - 1
                    ' A code already present is not added a second time; instead a translated
                    ' warning naming it is raised.
                    If dttPromo.Select("tb_codrepr = " & NTSCInt(dttPromoSpec.Rows(lIdx2)("tb_codrepr"))).Length > 0 Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129478413142318409, "La promozione |" & NTSCInt(dttPromoSpec.Rows(lIdx2)("tb_codrepr")) & "| - '|" & NTSCStr(dttPromoSpec.Rows(lIdx2)("tb_desrepr")) & "|' derivata da un premio non sarà valutata, in quanto è già presente tra le promozione attive")))
                    Else
                        'Controllo della compatibilità tra promo specifiche utente  e le promo specifiche del tipo tessera già caricate
                        If Not IsNothing(lTessere) AndAlso lTessere.Length > 0 Then
                            ' Compatibility is checked only against the first card in lTessere. An
                            ' incompatible promotion is reported and skipped.
                            If Not Me.CompatibilitaPromozioni(strDitta, NTSCInt(dttPromoSpec.Rows(lIdx2)("tb_codrepr")), lTessere(0), dttPromoSpec.Rows(lIdx2)) Then
                                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129478419132030578, "La promozione |" & NTSCInt(dttPromoSpec.Rows(lIdx2)("tb_codrepr")) & "| - |" & NTSCStr(dttPromoSpec.Rows(lIdx2)("tb_desrepr")) & "| derivata da un premio non sarà valutata, in quanto non è compatibile con le altre promozioni presenti sulla tessera")))
                                Continue For
                            End If
                        End If

                        ' Copies values by column name into a new blank row. Every column of
                        ' dttPromo must therefore exist in dttPromoSpec, and any extra columns in
                        ' dttPromoSpec are ignored.
                        dttPromo.Rows.Add()
                        For Each dtcColPromoSpec In dttPromo.Columns
                            dttPromo.Rows(dttPromo.Rows.Count - 1).Item(dtcColPromoSpec.ColumnName) = dttPromoSpec.Rows(lIdx2).Item(dtcColPromoSpec.ColumnName)
                        Next
                    End If
                Next
            End If

            'Eventuali promozioni omaggio da app oppure abbinate alla promo 
            'Inizializzo il dataset per la conta dei legami promizonali
            dsPromoOmaggi = New DataSet
            ' The loop runs backwards because rows may be deleted inside it. Deleting a newly
            ' added row removes it from the collection at once, which would shift later indexes.
            For lIdx = dttPromo.Rows.Count - 1 To 0 Step -1
                ' tb_nprclie is a per-customer limit, counted with lConto and compared with
                ' xx_nprclie. Example: with a limit of 3, a count of 3 deletes the row and a count
                ' of 2 keeps it.
                If NTSCInt(dttPromo.Rows(lIdx)("tb_nprclie")) > 0 Then
                    'Conto anche le omaggio abbinata
                    oCldComm.TrovaNumeroUsiPromo(dttPromo.Rows(lIdx), dsPromoOmaggi, lConto)

                    ' Types F and A are never deleted here. They go to
                    ' CaricaPromozioni_ControlloMassimoPerOmaggio with mode C, and a False result
                    ' skips the tb_npromo check for that row.
                    If NTSCStr(dttPromo.Rows(lIdx)("tb_tipopr")) <> "F" And NTSCStr(dttPromo.Rows(lIdx)("tb_tipopr")) <> "A" Then
                        If NTSCInt(dttPromo.Rows(lIdx)("tb_nprclie")) <= NTSCInt(dttPromo.Rows(lIdx)("xx_nprclie")) Then
                            dttPromo.Rows(lIdx).Delete()
                            Continue For
                        End If
                    Else
                        If Not Me.CaricaPromozioni_ControlloMassimoPerOmaggio(strDitta, dttPromo.Rows(lIdx), "C", dsPromoOmaggi) Then
                            Continue For
                        End If
                    End If
                End If

                ' The same test follows for tb_npromo against xx_npromo. Counting uses customer 0
                ' instead of lConto, and mode P applies for types F and A.
                If NTSCInt(dttPromo.Rows(lIdx)("tb_npromo")) > 0 Then
                    'Conto anche le omaggio abbinata
                    oCldComm.TrovaNumeroUsiPromo(dttPromo.Rows(lIdx), dsPromoOmaggi, 0)

                    If NTSCStr(dttPromo.Rows(lIdx)("tb_tipopr")) <> "F" And NTSCStr(dttPromo.Rows(lIdx)("tb_tipopr")) <> "A" Then
                        If NTSCInt(dttPromo.Rows(lIdx)("tb_npromo")) <= NTSCInt(dttPromo.Rows(lIdx)("xx_npromo")) Then
                            dttPromo.Rows(lIdx).Delete()
                            Continue For
                        Else

                        End If
                    Else
                        If Not Me.CaricaPromozioni_ControlloMassimoPerOmaggio(strDitta, dttPromo.Rows(lIdx), "P", dsPromoOmaggi) Then
                            Continue For
                        End If
                    End If

                Else

                End If
            Next

            ' Rows marked deleted are removed for good here, so the footer check and the caller
            ' see only the promotions that survived.
            dttPromo.AcceptChanges()
            ' With no footer reason (0) the footer promotions loaded are listed as not applied.
            If lCausalePromoPiede >= 0 Then
                If dttPromo.Columns.Count > 2 Then
                    ' Footer promotions are types T and U. With a reason of 0 their descriptions
                    ' go into one warning; a positive reason raises nothing, and a negative one
                    ' skips the whole check.
                    Dim dtrPromoPiede() As DataRow = dttPromo.Select("tb_tipopr IN ('T','U')")
                    If dtrPromoPiede.Length > 0 Then
                        If lCausalePromoPiede = 0 Then
                            Dim strMsg As String = ""
                            strMsg = oApp.Tr(Me, 129751617669956070, "Le promozioni: " & vbCrLf)
                            For Each dtrPromo As DataRow In dtrPromoPiede
                                strMsg &= NTSCStr(dtrPromo("tb_desrepr")) & vbCrLf
                            Next
                            strMsg &= oApp.Tr(Me, 129751618312871325, "Non saranno applicate in quanto non è stata indicata la causale di magazzino per le promozioni di piede nella Personalizzazione GPV")
                            Me.ThrowRemoteEvent(New NTSEventArgs("", strMsg))
                        End If
                    End If
                End If
            End If

            ' Footer promotions stay in dttPromo even when the warning is raised.
            Return True

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
        End Try
    End Function

    ''' <summary>
    ''' Loads only card promotions, with no generic fallback and no limit filtering, and tags every
    ''' row with xx_agente and xx_nagente. dttPromo is not reset, so calling it again with the same
    ''' table adds further agents' promotions. It stays as passed in when lTessere is empty.
    ''' </summary>
    Public Overridable Function CaricaPromozioniAgente(ByVal strDitta As String, ByVal strProgChiamante As String, ByVal lNAgente As Integer, ByVal lAgente As Integer, ByVal dtDataPromo As Date, ByVal dOraPromo As Decimal, ByVal lTessere() As Integer, ByVal lCodrere As Integer, ByVal lCodstab As Integer, ByRef dttPromo As DataTable) As Boolean
        Try
            Dim dttTipoTessera As DataTable = Nothing
            Dim lCodrett As Integer
            Dim dtrTipoTesseraApp As DataRow

            If Not IsNothing(lTessere) AndAlso lTessere.Length > 0 Then
                For Each lCodrett In lTessere
                    'Carico le promo del tipo tessera del cliente
                    If Not oCldComm.CaricaTipoTesseraDaTessera(strDitta, lCodrett, dttTipoTessera) Then
                        Return False
                    End If

                    If dttTipoTessera.Rows.Count > 0 Then

                        If Not oCldComm.CaricaPromoDaTipoTessera(strDitta, NTSCInt(dttTipoTessera.Rows(0)("tb_codrett")), _
                                                                 lCodrere, lCodstab, True, dtDataPromo, dOraPromo, dttTipoTessera) Then
                            Return False
                        End If

                        If dttTipoTessera.Rows.Count > 0 Then
                            For Each dtrTipoTesseraApp In dttTipoTessera.Rows
                                dtrTipoTesseraApp.Item("xx_contratto") = lCodrett
                                dtrTipoTesseraApp.Item("xx_agente") = lAgente
                                dtrTipoTesseraApp.Item("xx_nagente") = lNAgente
                            Next

                            If dttPromo Is Nothing Then
                                ' The first contribution is copied whole, tags included, as the
                                ' result table.
                                dttPromo = dttTipoTessera.Copy()
                            Else
                                For Each dtrTipoTesseraApp In dttTipoTessera.Rows
                                    ' Duplicates are checked per promotion, agent and agent number
                                    ' together, so the same promotion can appear once for each
                                    ' agent.
                                    If dttPromo.Select("tb_codrepr = " & NTSCInt(dtrTipoTesseraApp("tb_codrepr")) & " AND xx_agente = " & lAgente & " AND xx_nagente = " & lNAgente).Length = 0 Then
                                        dttPromo.Rows.Add(dtrTipoTesseraApp.ItemArray)
                                        dttPromo.Rows(dttPromo.Rows.Count - 1).Item("xx_agente") = lAgente
                                        dttPromo.Rows(dttPromo.Rows.Count - 1).Item("xx_nagente") = lNAgente
                                    End If
                                Next
                            End If
                        End If

                    End If
                Next

            End If

            ' Commits the table so the caller receives unchanged rows. The step is skipped when no
            ' table was ever built.
            If dttPromo IsNot Nothing Then dttPromo.AcceptChanges()

            Return True

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
        End Try
    End Function


End Class
