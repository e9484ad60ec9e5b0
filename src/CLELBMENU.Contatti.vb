' Matches organisation records against existing contacts with a weighted field comparison, keeps
' organisation and contact data in step, moves mail settings from organisation rows into email
' configurations, and creates an automatic activity for a new opportunity.
' ProponiContattoNuovaOrganizzazione drives the matching: it calls ControllaPunteggioCollegamento
' for each candidate, which adds weights to two shared ByRef counters through the _Stringa and
' _Numero comparers, with phone values first normalised by SemplificaNumeroTelefono.
' TrasferisciConfigurazionePosta calls CompilaDatiDaOpzioniDiRegistro for each row before saving
' it. Data access is delegated to oCldComm, and every method reports errors through the same
' GestErrorCallThrow branch.
Imports SytaVan.CLN__STD

Partial Public Class CLELBMENU
    Inherits CLE__BASN

#Region "Contatti Automatici"

    ''' <summary>
    ''' Adds weights into the caller's counters without resetting them, so the caller must zero
    ''' lCoerenze and lConflitti before each candidate, as ProponiContattoNuovaOrganizzazione does.
    ''' Weights run from 1 (title, state, swapped names) up to 10 (operator and social user names).
    ''' </summary>
    Public Overridable Sub ControllaPunteggioCollegamento(ByVal dtrOrganig As DataRow, ByVal dtrContatto As DataRow, ByRef lCoerenze As Integer, ByRef lConflitti As Integer)
        Try
            ' Name and surname compared in place are worth 2 each, but a literal 0 is passed for
            ' conflicts, so a differing name never penalises the candidate.
            ControllaPunteggioCollegamento_Stringa(NTSCStr(dtrOrganig("og_descont")), NTSCStr(dtrContatto("co_descont")), 2, lCoerenze, 0)
            ControllaPunteggioCollegamento_Stringa(NTSCStr(dtrOrganig("og_descont2")), NTSCStr(dtrContatto("co_descont2")), 2, lCoerenze, 0)

            ' Cross-checks name against surname at weight 1 to reward records where the two fields
            ' were entered swapped; mismatches again go into a discarded 0, so a normal
            ' non-swapped pair costs nothing.
            ControllaPunteggioCollegamento_Stringa(NTSCStr(dtrOrganig("og_descont")), NTSCStr(dtrContatto("co_descont2")), 1, lCoerenze, 0)
            ControllaPunteggioCollegamento_Stringa(NTSCStr(dtrOrganig("og_descont2")), NTSCStr(dtrContatto("co_descont")), 1, lCoerenze, 0)


            ControllaPunteggioCollegamento_Stringa(NTSCStr(dtrOrganig("og_titolo")), NTSCStr(dtrContatto("co_titolo")), 1, lCoerenze, lConflitti)
            ControllaPunteggioCollegamento_Stringa(NTSCStr(dtrOrganig("og_indir")), NTSCStr(dtrContatto("co_indir")), 7, lCoerenze, lConflitti)
            ControllaPunteggioCollegamento_Stringa(NTSCStr(dtrOrganig("og_cap")), NTSCStr(dtrContatto("co_cap")), 2, lCoerenze, lConflitti)
            ControllaPunteggioCollegamento_Stringa(NTSCStr(dtrOrganig("og_citta")), NTSCStr(dtrContatto("co_citta")), 2, lCoerenze, lConflitti)
            ControllaPunteggioCollegamento_Stringa(NTSCStr(dtrOrganig("og_prov")), NTSCStr(dtrContatto("co_prov")), 2, lCoerenze, lConflitti)
            ControllaPunteggioCollegamento_Stringa(NTSCStr(dtrOrganig("og_stato")), NTSCStr(dtrContatto("co_stato")), 1, lCoerenze, lConflitti)
            ControllaPunteggioCollegamento_Stringa(NTSCStr(dtrOrganig("og_datnasc")), NTSCStr(dtrContatto("co_datnasc")), 7, lCoerenze, lConflitti)

            ControllaPunteggioCollegamento_Numero(NTSCDec(dtrOrganig("og_codstco")), NTSCDec(dtrContatto("co_codstco")), 1, lCoerenze, lConflitti)
            ControllaPunteggioCollegamento_Numero(NTSCDec(dtrOrganig("og_referente")), NTSCDec(dtrContatto("co_referente")), 4, lCoerenze, lConflitti)

            ControllaPunteggioCollegamento_Stringa(NTSCStr(dtrOrganig("og_coperat")), NTSCStr(dtrContatto("co_coperat")), 10, lCoerenze, lConflitti)

            ControllaPunteggioCollegamento_Stringa(NTSCStr(dtrOrganig("og_fbuser")), NTSCStr(dtrContatto("co_fbuser")), 10, lCoerenze, lConflitti)
            ControllaPunteggioCollegamento_Stringa(NTSCStr(dtrOrganig("og_twitteruser")), NTSCStr(dtrContatto("co_twitteruser")), 10, lCoerenze, lConflitti)
            ControllaPunteggioCollegamento_Stringa(NTSCStr(dtrOrganig("og_skypeuser")), NTSCStr(dtrContatto("co_skypeuser")), 10, lCoerenze, lConflitti)


            ' Phone-like values are normalised on both sides first, so "+39 02-123.4567" and
            ' "021234567" count as equal and score 8.
            ControllaPunteggioCollegamento_Stringa(SemplificaNumeroTelefono(NTSCStr(dtrOrganig("og_telefpers"))), SemplificaNumeroTelefono(NTSCStr(dtrContatto("co_telefpers"))), 8, lCoerenze, lConflitti)
            ControllaPunteggioCollegamento_Stringa(SemplificaNumeroTelefono(NTSCStr(dtrOrganig("og_faxpers"))), SemplificaNumeroTelefono(NTSCStr(dtrContatto("co_faxpers"))), 8, lCoerenze, lConflitti)
            ControllaPunteggioCollegamento_Stringa(SemplificaNumeroTelefono(NTSCStr(dtrOrganig("og_emailpers"))), SemplificaNumeroTelefono(NTSCStr(dtrContatto("co_emailpers"))), 8, lCoerenze, lConflitti)
            ControllaPunteggioCollegamento_Stringa(SemplificaNumeroTelefono(NTSCStr(dtrOrganig("og_cellpers"))), SemplificaNumeroTelefono(NTSCStr(dtrContatto("co_cellpers"))), 8, lCoerenze, lConflitti)

        Catch ex As Exception
            ' GestErrorCallThrow picks between rethrowing as SOLNONEXException and raising a
            ' remote event; on the event path execution continues, and functions without an
            ' explicit Return fall back to their default (False or Nothing).
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Counters are ByRef so calls accumulate; the string arguments are ByVal, so trimming and
    ''' uppercasing never touch the caller's values. Comparison is case-insensitive and ignores
    ''' outer spaces, so " Roma" and "ROMA" count as coherent.
    ''' </summary>
    Public Overridable Sub ControllaPunteggioCollegamento_Stringa(ByVal strValOrganig As String, ByVal strValContatto As String, ByVal lPunti As Integer, ByRef lCoerenze As Integer, ByRef lConflitti As Integer)
        Try
            strValOrganig = strValOrganig.Trim.ToUpper
            strValContatto = strValContatto.Trim.ToUpper

            ' A value missing on either side neither rewards nor penalises: if only one record has
            ' a city, the score is unchanged.
            If Not (strValOrganig <> "" AndAlso strValContatto <> "") Then Exit Sub

            If strValOrganig = strValContatto Then
                lCoerenze += lPunti
            Else
                lConflitti += lPunti
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    Public Overridable Sub ControllaPunteggioCollegamento_Numero(ByVal dValOrganig As Decimal, ByVal dValContatto As Decimal, ByVal lPunti As Integer, ByRef lCoerenze As Integer, ByRef lConflitti As Integer)
        Try

            ' Zero is treated as "not set", so only two nonzero codes are scored, e.g. 5 vs 5 adds
            ' the weight to coherence, 5 vs 7 to conflicts, 5 vs 0 nothing.
            If Not (dValOrganig <> 0 AndAlso dValContatto <> 0) Then Exit Sub

            If dValOrganig = dValContatto Then
                lCoerenze += lPunti
            Else
                lConflitti += lPunti
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the input unchanged whenever it cannot reduce it to a plausible digit-only number,
    ''' so non-phone text passes through as is and is compared verbatim.
    ''' </summary>
    Public Overridable Function SemplificaNumeroTelefono(ByVal strNumero As String) As String
        Dim strNum As String
        Dim cCarattere As Char

        Try
            If strNumero = "" Then Return strNumero
            ' Removes spaces, dashes, slashes, backslashes, dots and parentheses, so differently
            ' formatted numbers collapse to the same string.
            strNum = strNumero.Replace(" ", "").Replace("-", "").Replace("/", "").Replace("\", "").Replace(".", "").Replace("(", "").Replace(")", "")
            ' The prefix checks run in sequence, so "0039 333 1234567" becomes "00393331234567",
            ' skips the "+39" and "039" tests, and ends as "3331234567".
            If strNum.StartsWith("+39") Then strNum = strNum.Substring(3)
            If strNum.StartsWith("039") Then strNum = strNum.Substring(3)
            If strNum.StartsWith("0039") Then strNum = strNum.Substring(4)
            ' Any "+" still present after the prefix stripping is dropped.
            strNum = strNum.Replace("+", "")
            ' Fewer than 7 remaining characters is treated as not a phone number and the original
            ' text is returned, not the stripped one.
            If strNum.Length < 7 Then Return strNumero
            For Each cCarattere In strNum.ToCharArray
                ' One non-digit anywhere, e.g. a letter in an email address, abandons
                ' normalisation and returns the original string.
                If Not IsNumeric(cCarattere) Then Return strNumero
            Next

            strNumero = strNum

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

        Return strNumero
    End Function

    Public Overridable Function ProponiContattoNuovaOrganizzazione(ByVal dtrOrganig As DataRow) As DataTable
        Dim dttContatti As DataTable = Nothing
        Dim dtrContatto As DataRow = Nothing
        Dim lCoerenze As Integer = 0
        Dim lConflitti As Integer = 0
        Dim dttOut As DataTable
        Dim dtrRicerca() As DataRow
        Dim dtrRiga As DataRow

        Try

            ' Candidates come only from contacts found by the organisation's name and surname; no
            ' match or a failed search yields Nothing, not an empty table.
            If Not oCldComm.CercaContattiPerNomeCognome(NTSCStr(dtrOrganig("og_descont")), NTSCStr(dtrOrganig("og_descont2")), dttContatti) Then Return Nothing
            If dttContatti.Rows.Count = 0 Then Return Nothing

            ' Working columns hold each candidate's conflicts, coherences and net score so the
            ' caller can show why a contact was proposed.
            dttContatti.Columns.Add("xx_conflitti", GetType(Integer))
            dttContatti.Columns.Add("xx_coerenze", GetType(Integer))
            dttContatti.Columns.Add("xx_punteggio", GetType(Integer))
            For Each dtrContatto In dttContatti.Rows
                lCoerenze = 0
                lConflitti = 0

                ControllaPunteggioCollegamento(dtrOrganig, dtrContatto, lCoerenze, lConflitti)

                ' Net score decides: 10 coherences and 4 conflicts keep the row with score 6,
                ' while 3 and 3 give 0 and the row is deleted.
                If lCoerenze - lConflitti <= 0 Then
                    dtrContatto.Delete()
                Else
                    dtrContatto("xx_conflitti") = lConflitti
                    dtrContatto("xx_coerenze") = lCoerenze
                    dtrContatto("xx_punteggio") = lCoerenze - lConflitti
                End If
            Next

            ' Commits the pass: rows marked deleted are removed and the written scores stop being
            ' pending changes, so the Count check below sees only kept candidates.
            dttContatti.AcceptChanges()

            If dttContatti.Rows.Count = 0 Then Return Nothing

            'ORDINA
            dttOut = dttContatti.Clone
            ' Clone copies only the schema; the rows are re-added in descending score order, so
            ' the best candidate is row 0 of the result.
            dtrRicerca = dttContatti.Select("", "xx_punteggio DESC")
            For Each dtrRiga In dtrRicerca
                dttOut.Rows.Add(dtrRiga.ItemArray)
            Next

            Return dttOut

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Return Nothing
        End Try
    End Function

    Public Overridable Function RitornaOrganizzazioniCollegateAContatto(ByVal lContatto As Integer, ByRef dttOut As DataTable) As Boolean
        Try
            Return oCldComm.RitornaOrganizzazioniCollegateAContatto(lContatto, dttOut)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Loads the organisation by company and progressive number and builds a contact from its first
    ''' row; False means no such organisation.
    ''' </summary>
    Public Overridable Function CreaNuovoContattoDaOrganig(ByVal strDitta As String, ByVal lOrganig As Integer) As Boolean
        Dim dttOrg As DataTable = Nothing

        Try
            oCldComm.RitornaOrganizzazioneDaProgressivo(strDitta, lOrganig, dttOrg)

            ' dttOrg is filled by RitornaOrganizzazioneDaProgressivo through ByRef; the method
            ' relies on that call to supply a table.
            If dttOrg.Rows.Count = 0 Then Return False

            oCldComm.CreaNuovoContatto(dttOrg.Rows(0))

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function


    Public Overridable Function AggiornaContattoDaOrganig(ByVal strDitta As String, ByVal lOrganig As Integer) As Boolean
        Try
            Return oCldComm.AggiornaContattoDaOrganizzazione(strDitta, lOrganig)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function


    ''' <summary>
    ''' Rows without a linked contact (og_contatto zero) get a new contact, and the id it returns is
    ''' written back into that row; linked rows are updated by og_progr. The table itself is not
    ''' saved here.
    ''' </summary>
    Public Overridable Function AggiornaContattiDaDatatable(ByVal strDittaCorrente As String, ByVal dttOrganig As DataTable) As Boolean
        Dim dtrOrg As DataRow

        Try
            For Each dtrOrg In dttOrganig.Rows
                If NTSCInt(dtrOrg("og_contatto")) = 0 Then
                    dtrOrg("og_contatto") = oCldComm.CreaNuovoContatto(dtrOrg)
                Else
                    oCldComm.AggiornaContattoDaOrganizzazione(strDittaCorrente, NTSCInt(dtrOrg("og_progr")))
                End If
            Next

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Overridable Function TrasferisciConfigurazionePosta() As Boolean
        Dim dttOrganig As DataTable
        Dim dtrOrganig As DataRow

        Try
            'CONTROLLA CHE I DATI NON SIANO STATI GIA' TRASFERITI
            If oCldComm.VerificaDatiTrasferiti Then Return True

            'LEGGI CONFIGURAZIONI MAIL IN ORGANIG
            dttOrganig = oCldComm.RitornaConfigurazioniPostaOrganig()

            ' Nothing to migrate is reported as False rather than success.
            If dttOrganig Is Nothing OrElse dttOrganig.Rows.Count = 0 Then Return False

            'INSERISCI LE CONFIGURAZIONI EMAIL
            For Each dtrOrganig In dttOrganig.Rows
                ' Rows without an operator code are skipped, because the registry options are read
                ' per operator.
                If NTSCStr(dtrOrganig("og_coperat")).Trim = "" Then Continue For

                ' The first failing row stops the whole migration with False, before the
                ' organisation data and registry options are cleared, so the sources stay in
                ' place.
                If Not CompilaDatiDaOpzioniDiRegistro(dtrOrganig) Then Return False

                If Not oCldComm.AggiungiConfigurazioneEmailDaOrganig(dtrOrganig) Then Return False
            Next

            'SVUOTA CONFIGURAZIONE SU ORGANIG
            If Not oCldComm.SvuotaConfigurazionePostaSuOrganig Then Return False

            'CANCELLA OPZIONI DI REGISTRO DELLA CONFIGURAZIONE POSTA
            If Not oCldComm.CancellaOpzioniRegistroConfigurazionePosta Then Return False

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Overridable Function CompilaDatiDaOpzioniDiRegistro(ByVal dtrConfig As DataRow) As Boolean
        ' The current user name is saved before the Try so the Finally block can always restore
        ' it.
        Dim strUtenteCorrente As String = oApp.User.Nome
        Try
            ' Settings are read per user, so oApp.User.Nome is switched to the row's operator for
            ' the reads below.
            oApp.User.Nome = NTSCStr(dtrConfig("og_coperat"))

            ' AUTHSECURE defaults to "0", which maps to "N"; any other stored value maps to "S".
            If oCldComm.GetSettingBusDitt(NTSCStr(dtrConfig("codditt")), "BSEMGMAI", "OPZIONIUT", ".", "AUTHSECURE", "0", ".", "0") = "0" Then
                dtrConfig("og_authsecure") = "N"
            Else
                dtrConfig("og_authsecure") = "S"
            End If

            dtrConfig("og_configu") = oCldComm.GetSettingBusDitt(NTSCStr(dtrConfig("codditt")), "BSXXWMAI", "OPZIONIUT", ".", "AUTH", "A", ".", "A")

            dtrConfig("og_exchuseru") = oCldComm.GetSettingBusDitt(NTSCStr(dtrConfig("codditt")), "BSXXWMAI", "OPZIONIUT", ".", "LOG", "", ".", "")
            dtrConfig("og_pwdmailu") = oCldComm.GetSettingBusDitt(NTSCStr(dtrConfig("codditt")), "BSXXWMAI", "OPZIONIUT", ".", "PWD", "", ".", "")
            ' Marks the row unchanged, so the filled-in values do not appear as pending edits on
            ' the organisation row.
            dtrConfig.AcceptChanges()

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Restores the original user even after an error, so later code does not run under the
            ' migrated operator's name.
            oApp.User.Nome = strUtenteCorrente
        End Try
    End Function

#End Region


#Region "Attività automatiche su Opportunità"

    ''' <summary>
    ''' CREA NUOVA ATTIVITA' AUTOMATICA SU UNA NUOVA OPPORTUNITA'
    ''' </summary>
    Public Overridable Function CreazioneAutomaticaAttivita_NuovaOpportunita(ByVal strDitta As String, ByVal dtrOpportunita As DataRow) As Boolean
        Dim dttAttivita As DataTable
        Dim lTipoAttiv As Integer

        Try
            'LEGGI TIPO ATTIVITA DEFAULT
            lTipoAttiv = oCldComm.RitornaTipoAttivitaDefault(strDitta, "U")
            ' With no default activity type for "U" nothing is prepared or saved and the result is
            ' False.
            If lTipoAttiv = 0 Then Return False

            'COMPILA DATI ATTIVITA'
            dttAttivita = CreazioneAutomaticaAttivita_NuovaOpportunita_PreparaDati(strDitta, dtrOpportunita, lTipoAttiv)

            'SALVA NUOVA ATTIVITA'
            Return oCldComm.SalvaNuovaAttivita(dttAttivita)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

#End Region

End Class
