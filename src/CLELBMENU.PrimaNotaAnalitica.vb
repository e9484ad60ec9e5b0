' Builds the analytic-accounting rows for one accounting line and appends them to the caller's
' DataTable dttCa2. A custom implementation is offered the call first; if it handles it, its
' results are returned. Otherwise the code checks the CG account (origin "C" only) and resolves
' and validates the main CA account. It then takes a new "PX" progressive and adds a row for the
' main CA account. Finally it adds an opposite-sign row on a linked account, with both rows
' sharing the same progressive. Validation failures set strErr and return False, and exceptions go
' through GestError.
Imports System.Reflection
Imports SytaVan.CLN__STD

Partial Public Class CLELBMENU
    Inherits CLE__BASN

#Region " Metodi Funzioni "
    ''' <summary>
    ''' Returns True when rows were added and also when nothing needs writing: a zero amount, or a
    ''' CG account whose an_flci is blank. dttCa2 must already have the pa2_* columns, because rows
    ''' are appended to it and never cleared here.
    ''' </summary>
    Public Overridable Function WriPriana2CG(ByVal strDitta As String, ByVal strDescrMsg As String, ByVal nEscomp As Integer, ByVal strDatregCG As String, ByVal lNumregCG As Integer, ByVal nRigaCG As Integer, ByRef dttCa2 As DataTable, ByVal dImporto As Decimal, ByVal nCodcaca As Integer, ByVal lContoCG As Integer, ByVal strDarave As String, ByVal nContropCa As Integer, ByVal nCodcena As Integer, ByVal strLinea As String, ByVal lCommeca As Integer, ByVal nCoddivi As Integer, ByVal lCodstab As Integer, ByVal lCodcli As Integer, ByVal strCodart As String, ByVal nFaseart As Integer, ByVal strDatini As String, ByVal strDatfin As String, ByVal strIntegr As String, ByVal dQta As Decimal, ByRef strErr As String, ByVal lContoCa As Integer, ByVal lContropCa As Integer, ByVal strOrigine As String, ByVal bChiusureAnnuali As Boolean, ByVal strSubcommeca As String, ByVal lIdwbs As Integer) As Boolean
        Dim dttBase As New DataTable
        Dim dttAcca As New DataTable
        Dim nProgr2 As Integer = 0
        Dim dttTabPecx As New DataTable
        ' Both hold accrual-period codes (an_accperi for the CG account, ac_accperi for the CA
        ' account), compared to keep linked accounts on the same competence-date handling.
        Dim strAccCA As String = ""
        Dim strAccCG As String = ""
        ' Keeps the main CA account, because lContoCa is overwritten with the linked account and
        ' the error at 199 still needs to name the main one.
        Dim lContoCaPrincipale As Integer = 0

        Try
            Dim oMyInfo As Object = Nothing

            ' The order must match the signature, because the custom path reads the results back
            ' by position: index 6 is dttCa2 and index 24 is strErr.
            Dim oPars As New ArrayList(New Object() {strDitta, strDescrMsg, nEscomp, strDatregCG, lNumregCG, nRigaCG, dttCa2, dImporto, nCodcaca, lContoCG, strDarave, nContropCa, nCodcena, strLinea, lCommeca, nCoddivi, lCodstab, lCodcli, strCodart, nFaseart, strDatini, strDatfin, strIntegr, dQta, strErr, lContoCa, lContropCa, strOrigine, bChiusureAnnuali, strSubcommeca, lIdwbs})
            ' When a custom function handles the call, its ByRef outputs are copied back from
            ' oPars and its boolean result comes from oMyInfo, so the standard logic below is
            ' skipped entirely.
            If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod, oPars, oMyInfo) Then
                dttCa2 = CType(oPars(6), DataTable)
                strErr = NTSCStr(oPars(24))
                Return CBool(oMyInfo)
            Else
                ' Starts empty so the check after AggNuma at 101 only sees errors raised during
                ' this call.
                strErr = ""

                'Se il conto di CA non ha scomposizione o quantita delle singole contropartite CA e' zero esce
                If dImporto = 0 Then
                    Return True
                End If

                ' For non-CG origins the registration references are zeroed, so the rows carry no
                ' CG link. This also turns off the accrual comparison at 85, which requires
                ' lContoCG <> 0.
                If strOrigine <> "C" Then
                    lNumregCG = 0
                    nRigaCG = 0
                    lContoCG = 0
                Else
                    'Verifica se il conto di contro partita e gestito con contatbilita analtica duplice contabile
                    oCldComm.ValCodiceDb(lContoCG.ToString, strDitta, "ANAGRA", "N", "", dttBase, "", "", "")

                    ' No row means the CG account code was not found in ANAGRA.
                    If dttBase.Rows.Count = 0 Then
                        strErr = oApp.Tr(Me, 129291852932539062, "ATTENZIONE: errore in fase di scrittura 'Contabilità analitica duplice contabile' sulla riga del |" & strDescrMsg & "|:" & vbCrLf & "la registrazione di analitica è collegata alla contabilitàgenerale, ma non è stato indicato il conto di CG a cui deve essere collegata")
                        Return False
                    Else
                        ' A blank an_flci means this CG account is not handled by dual analytic
                        ' accounting, so the call succeeds without adding rows.
                        strAccCG = NTSCStr(dttBase.Rows(0).Item("an_accperi"))
                        If NTSCStr(dttBase.Rows(0).Item("an_flci")).Trim = "" Then
                            Return True
                        End If
                    End If

                    ' Emptied before dttBase is reused for the TABCOVE lookup.
                    dttBase.Clear()
                End If

                oCldComm.ValCodiceDb("1", strDitta, "TABPECX", "N", "", dttTabPecx, "", "", "")

                ' A CA account passed by the caller takes precedence; only when it is 0 is it
                ' derived from counterpart nContropCa through tb_concova.
                If lContoCa = 0 Then
                    'Legge il conto di contropartita CA
                    oCldComm.ValCodiceDb(nContropCa.ToString, strDitta, "TABCOVE", "N", "", dttBase, "", "", "")

                    If dttBase.Rows.Count = 0 Then
                        strErr = oApp.Tr(Me, 129290342191337891, "ATTENZIONE: errore in fase di scrittura 'Contabilità analitica duplice contabile' sulla riga del |" & strDescrMsg & "|:" & vbCrLf & "Contropartita |" & nContropCa.ToString & "| non presente nelle 'Contropartite Ditta'")
                        Return False
                    Else
                        lContoCa = NTSCInt(dttBase.Rows(0).Item("tb_concova"))

                        dttBase.Clear()
                    End If
                End If

                ' Still 0 when the caller passed none and the counterpart has no tb_concova set.
                If lContoCa = 0 Then
                    strErr = oApp.Tr(Me, 129290375998017578, "ATTENZIONE: errore in fase di scrittura 'Contabilità analitica duplice contabile' sulla riga del |" & strDescrMsg & "|:" & vbCrLf & "Conto di CA non impostato, oppure non indicato nella contropartita ditta |" & nContropCa.ToString & "|")
                    Return False
                Else
                    'Con questa operazione si effettuano telle verifiche su conto CA
                    oCldComm.ValCodiceDb(lContoCa.ToString, strDitta, "ANAGCA", "N", "", dttAcca, "", "", "")

                    'Se il codice e inesistente esce
                    If dttAcca.Rows.Count = 0 Then
                        ' The main CA account must exist in ANAGCA, because its ac_rich* flags and
                        ' ac_accperi drive the rest of the method.
                        strErr = oApp.Tr(Me, 129291163717656250, "ATTENZIONE: errore in fase di scrittura 'Contabilità analitica duplice contabile' sulla riga del |" & strDescrMsg & "|:" & vbCrLf & "Conto di CA |" & lContoCa.ToString & "| non trovato nell'anagrafica sottoconti CA")
                        Return False
                    Else
                        ' Remembered so the linked account can be checked against it at 198.
                        strAccCA = dttAcca.Rows(0).Item("ac_accperi").ToString

                        ' Example: a CG account with an_accperi "D" and a CA account with
                        ' ac_accperi "N" fails when lContoCG is, say, 1200. With origin other than
                        ' "C", lContoCG is 0 and the check never fires.
                        If strAccCG <> strAccCA And lContoCG <> 0 Then
                            strErr = oApp.Tr(Me, 129291852447421875, "ATTENZIONE: errore in fase di scrittura 'Contabilità analitica duplice contabile' sulla riga del |" & strDescrMsg & "|:" & vbCrLf & "Conto di CA |" & lContoCa.ToString & "| ha una gestione date di competenza diverso rispetto a quelli di CG (|" & lContoCG.ToString & "|)")
                            Return False
                        End If

                        ' Saved before the branch at 162-182 replaces lContoCa with the linked
                        ' account.
                        lContoCaPrincipale = lContoCa

                        'Legge condizioni e imposta valori default sul conto di CA principale
                        If Not WriPriana2_TestContoCa(dttAcca, strDescrMsg, nCodcena, strLinea, lCommeca, nCoddivi, lCodstab, lCodcli, strCodart, nFaseart, strDatini, strDatfin, bChiusureAnnuali, strErr) Then
                            Return False
                        End If
                    End If

                    'Ottiene un nuovo progressivo
                    nProgr2 = oCldComm.LegNuma(strDitta, "PX", " ", 0, True)
                    ' LegNuma reads the next "PX" number and AggNuma records it. The value
                    ' returned becomes pa2_progr for both rows, tying the pair together.
                    nProgr2 = oCldComm.AggNuma(strDitta, "PX", " ", 0, nProgr2, True, True, strErr, Nothing)
                    If strErr <> "" Then Return False

                    '-------------------------------------------------------
                    'Popola; data table da scrivere
                    '-------------------------------------------------------

                    dttCa2.Rows.Add(dttCa2.NewRow)
                    ' Rows(Count - 1) is the row just added.
                    With dttCa2.Rows(dttCa2.Rows.Count - 1)
                        .Item("codditt") = strDitta
                        .Item("pa2_progr") = nProgr2

                        'Imposta il verso; puo essere contrario rispetto al padre
                        .Item("pa2_rigarg") = IIf(strDarave = "D", 1, 2)       'Indica a quale conto collegarlo; ha senso per i collegamenti con sconto; puo essere anche differente dal verso
                        .Item("pa2_darave") = strDarave                        'Valore del verso
                        .Item("pa2_idrigacontrop") = IIf(strDarave = "D", 2, 1)  'Indica con quale conto e importato
                        .Item("pa2_escomp") = nEscomp                        'Escompone; ha senso solo quando c' lo sconto

                        'Scrive la nuova analitica
                        .Item("pa2_conto") = lContoCa        'Conto CA
                        .Item("pa2_codcaca") = nCodcaca

                        'Testa se sul conto sono abilitati questi parametri
                        If NTSCStr(dttAcca.Rows(0).Item("ac_richcena")) <> "N" Then .Item("pa2_codcena") = nCodcena
                        If NTSCStr(dttAcca.Rows(0).Item("ac_richcfam")) <> "N" Then .Item("pa2_codcfam") = strLinea
                        If NTSCStr(dttAcca.Rows(0).Item("ac_richcomm")) <> "N" Then
                            .Item("pa2_commeca") = lCommeca
                            .Item("pa2_subcommeca") = strSubcommeca
                            .Item("pa2_idwbs") = lIdwbs
                        End If
                        If NTSCStr(dttAcca.Rows(0).Item("ac_richdivi")) <> "N" Then .Item("pa2_coddivi") = nCoddivi
                        If NTSCStr(dttAcca.Rows(0).Item("ac_richstab")) <> "N" Then .Item("pa2_codstab") = lCodstab
                        If NTSCStr(dttAcca.Rows(0).Item("ac_richcli")) <> "N" Then .Item("pa2_codcli") = lCodcli
                        If NTSCStr(dttAcca.Rows(0).Item("ac_richarti")) <> "N" Then
                            .Item("pa2_codart") = strCodart
                            .Item("pa2_fase") = nFaseart
                        End If

                        'E meglio mettere uno spazio che la " " perche in una stringa vuota non si viene a creare la primary key
                        If NTSCStr(.Item("pa2_codart")) = "" Then .Item("pa2_codart") = " "

                        'Discorso quantita; qui comunque essendoci anche il padre contereggia con importo; quantita
                        .Item("pa2_quant") = IIf(strDarave = "D", dQta, -dQta)
                        ' The quantda/importoda columns always hold the unsigned values, while
                        ' quant/importo carry the sign of the side.
                        .Item("pa2_quantda") = dQta
                        ' Example: dImporto 100 with strDarave "A" gives pa2_importo -100 here and
                        ' +100 on the second row, so the pair nets to zero.
                        .Item("pa2_importo") = IIf(strDarave = "D", dImporto, -dImporto)
                        .Item("pa2_importoda") = dImporto
                        .Item("pa2_origine") = strOrigine
                        .Item("pa2_datreg") = strDatregCG
                        .Item("pa2_numreg") = lNumregCG
                        .Item("pa2_riga") = nRigaCG
                        .Item("pa2_datini") = strDatini
                        .Item("pa2_datfin") = strDatfin
                        .Item("pa2_integr") = strIntegr

                        ' Audit stamp with the current time and the application user's name,
                        ' repeated on the second row.
                        .Item("pa2_ultagg") = Date.Now
                        .Item("pa2_opnome") = oApp.User.Nome
                    End With

                    'Se origine e contabilit generale; debbono essere inseriti due conti; quello di costo e quello di CA collegato al conto di CG
                    If strOrigine = "C" Then
                        'Legge l'eventuale conto di CA collegato che puo sovrascrivere il conto iniziale
                        If strDarave = "D" Then
                            ' For a debit line, the linked account column is picked by the main
                            ' account's ac_accperi: "N", "D" or "S". Any other code matches no
                            ' Case, and lContoCa keeps the main account.
                            Select Case NTSCStr(dttAcca.Rows(0).Item("ac_accperi"))
                                Case "N"
                                    lContoCa = NTSCInt(dttTabPecx.Rows(0).Item("tb_acontocoll"))
                                Case "D"
                                    lContoCa = NTSCInt(dttTabPecx.Rows(0).Item("tb_acontocolld"))
                                Case "S"
                                    lContoCa = NTSCInt(dttTabPecx.Rows(0).Item("tb_acontocolls"))
                            End Select
                        Else
                            ' For a credit line, the same choice uses the tb_dcontocoll* columns.
                            Select Case NTSCStr(dttAcca.Rows(0).Item("ac_accperi"))
                                Case "N"
                                    lContoCa = NTSCInt(dttTabPecx.Rows(0).Item("tb_dcontocoll"))
                                Case "D"
                                    lContoCa = NTSCInt(dttTabPecx.Rows(0).Item("tb_dcontocolld"))
                                Case "S"
                                    lContoCa = NTSCInt(dttTabPecx.Rows(0).Item("tb_dcontocolls"))
                            End Select
                        End If

                    Else
                        ' Outside CG origin, the second row goes to the caller's lContropCa; if
                        ' that is 0, the check at 187 fails.
                        lContoCa = lContropCa
                    End If

                    ' Emptied before the linked account is looked up into the same table.
                    dttAcca.Clear()

                    ' 0 comes from an unset TABPECX column for origin "C" or from lContropCa being
                    ' 0 otherwise.
                    If lContoCa = 0 Then
                        strErr = oApp.Tr(Me, 129290316032451172, "ATTENZIONE: errore in fase di scrittura 'Contabilità analitica duplice contabile' sulla riga del |" & strDescrMsg & "|:" & vbCrLf & "Conto di collegamento CA non indicato in 'Personalizzazione contabilità analitica ditta'")
                        Return False
                    Else
                        oCldComm.ValCodiceDb(lContoCa.ToString, strDitta, "ANAGCA", "N", "", dttAcca, "", "", "")

                        'Se il codice e inesistente esce
                        If dttAcca.Rows.Count = 0 Then
                            strErr = oApp.Tr(Me, 129291796585664062, "ATTENZIONE: errore in fase di scrittura 'Contabilità analitica duplice contabile' sulla riga del |" & strDescrMsg & "|:" & vbCrLf & "Conto di contropartita CA |" & lContoCa.ToString & "| non trovato nell'anagrafica sottoconti CA")
                            Return False
                        Else
                            ' The linked account must use the same accrual code as the main CA
                            ' account. Example: main "D" and linked "S" returns False.
                            If strAccCA <> dttAcca.Rows(0).Item("ac_accperi").ToString Then
                                strErr = oApp.Tr(Me, 129291796965498047, "ATTENZIONE: errore in fase di scrittura 'Contabilità analitica duplice contabile' sulla riga del |" & strDescrMsg & "|:" & vbCrLf & "Conto di contropartita CA |" & lContoCa.ToString & "| con gestione date di competenza diversa da quella impostata sul conto di CA principale (|" & lContoCaPrincipale.ToString & "|)")
                                Return False
                            Else
                                'Legge condizioni e imposta valori default sul conto di CA collegato al CG
                                If Not WriPriana2_TestContoCa(dttAcca, strDescrMsg, nCodcena, strLinea, lCommeca, nCoddivi, lCodstab, lCodcli, strCodart, nFaseart, strDatini, strDatfin, bChiusureAnnuali, strErr) Then
                                    Return False
                                End If

                                dttCa2.Rows.Add(dttCa2.NewRow)
                                With dttCa2.Rows(dttCa2.Rows.Count - 1)
                                    .Item("codditt") = strDitta
                                    .Item("pa2_progr") = nProgr2

                                    ' Every side field is the reverse of the first row, so the
                                    ' linked account takes the opposite side.
                                    .Item("pa2_rigarg") = IIf(strDarave = "D", 2, 1)         'Indica a quale conto collegarlo; ha senso per i collegamenti con sconto
                                    .Item("pa2_darave") = IIf(strDarave = "D", "A", "D").ToString   'Valore del verso
                                    .Item("pa2_idrigacontrop") = IIf(strDarave = "D", 1, 2)  'Indica con quale conto e importato
                                    .Item("pa2_escomp") = nEscomp

                                    'Scrive la nuova analitica
                                    .Item("pa2_conto") = lContoCa        'Conto CA
                                    .Item("pa2_codcaca") = nCodcaca

                                    'Testa se sul conto sono abilitati questi parametri
                                    If NTSCStr(dttAcca.Rows(0).Item("ac_richcena")) <> "N" Then .Item("pa2_codcena") = nCodcena
                                    If NTSCStr(dttAcca.Rows(0).Item("ac_richcfam")) <> "N" Then .Item("pa2_codcfam") = strLinea
                                    If NTSCStr(dttAcca.Rows(0).Item("ac_richcomm")) <> "N" Then
                                        .Item("pa2_commeca") = lCommeca
                                        .Item("pa2_subcommeca") = strSubcommeca
                                        .Item("pa2_idwbs") = lIdwbs
                                    End If
                                    If NTSCStr(dttAcca.Rows(0).Item("ac_richdivi")) <> "N" Then .Item("pa2_coddivi") = nCoddivi
                                    If NTSCStr(dttAcca.Rows(0).Item("ac_richstab")) <> "N" Then .Item("pa2_codstab") = lCodstab
                                    If NTSCStr(dttAcca.Rows(0).Item("ac_richcli")) <> "N" Then .Item("pa2_codcli") = lCodcli

                                    If NTSCStr(dttAcca.Rows(0).Item("ac_richarti")) <> "N" Then
                                        .Item("pa2_codart") = strCodart
                                        .Item("pa2_fase") = nFaseart
                                    End If

                                    'E meglio mettere uno spazio che la " " perche in una stringa vuota non si viene a creare la primary key
                                    If NTSCStr(.Item("pa2_codart")) = "" Then .Item("pa2_codart") = " "

                                    ' Signs are inverted compared with the first row: a debit line
                                    ' puts -dQta and -dImporto here.
                                    .Item("pa2_quant") = IIf(strDarave = "D", -dQta, dQta)
                                    .Item("pa2_quantda") = dQta
                                    .Item("pa2_importo") = IIf(strDarave = "D", -dImporto, dImporto)
                                    .Item("pa2_importoda") = dImporto
                                    .Item("pa2_origine") = strOrigine
                                    .Item("pa2_datreg") = strDatregCG
                                    .Item("pa2_numreg") = lNumregCG
                                    .Item("pa2_riga") = nRigaCG
                                    .Item("pa2_datini") = strDatini
                                    .Item("pa2_datfin") = strDatfin
                                    .Item("pa2_integr") = strIntegr
                                    ' Only the second row records the CG account, and only for
                                    ' origin "C". For other origins lContoCG was zeroed at 37
                                    ' anyway.
                                    .Item("pa2_contocg") = IIf(strOrigine = "C", lContoCG, 0)

                                    .Item("pa2_ultagg") = Date.Now
                                    .Item("pa2_opnome") = oApp.User.Nome
                                End With
                            End If
                        End If
                    End If

                End If
            End If

            ' Reached after both rows have been appended to dttCa2.
            Return True

        Catch ex As Exception
            ' GestErrorCallThrow decides how the error is reported: either rethrow it wrapped in
            ' NTSException, or raise it as a remote event and return False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
                Return False
            End If

        Finally
            ' Runs on every exit, including the early Returns, and clears only the working tables.
            ' The rows written to dttCa2 stay with the caller.
            dttBase.Clear()
            dttAcca.Clear()

            dttTabPecx.Clear()
        End Try
    End Function
#End Region

End Class
