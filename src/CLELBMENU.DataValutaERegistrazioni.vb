' Computes banded fee amounts from a tariff row, works out a bank value date for a registration,
' and checks and carries out the deletion of a Prima Nota registration. The two fee functions
' share one scheme: a fixed part, plus one percentage chosen from up to nine bands, then raised to
' a minimum. CalcolaDataValuta resolves the bank, reads its conditions for the bank causal through
' oCldComm, and shifts the registration date by calendar days, working days or non-Sunday days.
' For deletion, TestPreCancellaRegistrazione wraps TestPreCancellaRegistrazioneEx, which runs an
' ordered chain of checks whose messages come from ScriviLog; CancellaRegistrazione then hands the
' deletion to oCldComm. Each method rethrows failures as NTSException built by GestError.
Imports System.Runtime.InteropServices
Imports System.Resources
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Imports SytaVan.CLN__STRINGS

Partial Public Class CLELBMENU
    Inherits CLE__BASN

    '-------------------------------------------------------------------------------------
    Overridable Function ValorePercentuali(ByVal snaTmp As DataRow, ByVal dTotmerce As Decimal) As Decimal
        '-------------------------------------------------------------------------------------
        Dim dRet As Decimal
        Try
            ' The result starts from the fixed amount st_fisso. Then the first band, in order 1 to
            ' 8, whose limit st_baseN is positive and not below dTotmerce adds dTotmerce times
            ' st_valN percent. A zero limit skips that band while later bands are still tested, so
            ' limits are expected to rise from band to band.
            dRet = NTSCDec(snaTmp("st_fisso"))
            '
            If NTSCDec(snaTmp("st_base1")) > 0 And dTotmerce <= NTSCDec(snaTmp("st_base1")) Then
                ' Example: st_fisso 5, st_base1 1000, st_val1 2 and dTotmerce 800 give 5 + 800 * 2
                ' / 100 = 21.
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val1"))) / 100)
            ElseIf NTSCDec(snaTmp("st_base2")) > 0 And dTotmerce <= NTSCDec(snaTmp("st_base2")) Then
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val2"))) / 100)
            ElseIf NTSCDec(snaTmp("st_base3")) > 0 And dTotmerce <= NTSCDec(snaTmp("st_base3")) Then
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val3"))) / 100)
            ElseIf NTSCDec(snaTmp("st_base4")) > 0 And dTotmerce <= NTSCDec(snaTmp("st_base4")) Then
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val4"))) / 100)
            ElseIf NTSCDec(snaTmp("st_base5")) > 0 And dTotmerce <= NTSCDec(snaTmp("st_base5")) Then
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val5"))) / 100)
            ElseIf NTSCDec(snaTmp("st_base6")) > 0 And dTotmerce <= NTSCDec(snaTmp("st_base6")) Then
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val6"))) / 100)
            ElseIf NTSCDec(snaTmp("st_base7")) > 0 And dTotmerce <= NTSCDec(snaTmp("st_base7")) Then
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val7"))) / 100)
            ElseIf NTSCDec(snaTmp("st_base8")) > 0 And dTotmerce <= NTSCDec(snaTmp("st_base8")) Then
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val8"))) / 100)
            ElseIf NTSCDec(snaTmp("st_base8")) > 0 And dTotmerce > NTSCDec(snaTmp("st_base8")) Then
                ' Above the eighth limit the ninth rate st_val9 applies, but only when st_base8 is
                ' positive; with st_base8 zero and no earlier band matched, only the fixed amount
                ' remains. Example: st_base8 5000, st_val9 1 and dTotmerce 6000 add 60.
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val9"))) / 100)
            Else
            End If
            ' The amount is raised to st_minimo when it is lower. Example: fixed 5 plus 2% of 100
            ' gives 7; with st_minimo 10 the result is 10. A minimum of zero never changes a
            ' non-negative result.
            If dRet < NTSCDec(snaTmp("st_minimo")) Then
                dRet = NTSCDec(snaTmp("st_minimo"))
            End If
            '
            Return dRet
        Catch ex As Exception
            ' Any failure is rethrown as NTSException, including a column name absent from snaTmp,
            ' which DataRow reports as an exception.
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

    '-------------------------------------------------------------------------------------
    Overridable Function PesoPercentuali(ByVal snaTmp As DataRow, ByVal dPesolordo As Decimal, ByVal dTotmerce As Decimal) As Decimal
        '-------------------------------------------------------------------------------------
        Dim dRet As Decimal
        Try
            ' Same banded scheme as ValorePercentuali, except that the band is chosen by comparing
            ' the gross weight dPesolordo with the st_baseN limits, while the percentage is still
            ' applied to dTotmerce.
            dRet = NTSCDec(snaTmp("st_fisso"))
            '
            If NTSCDec(snaTmp("st_base1")) > 0 And dPesolordo <= NTSCDec(snaTmp("st_base1")) Then
                ' Example: st_fisso 0, st_base1 100, st_val1 3, dPesolordo 80 and dTotmerce 2000
                ' give 0 + 2000 * 3 / 100 = 60.
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val1"))) / 100)
            ElseIf NTSCDec(snaTmp("st_base2")) > 0 And dPesolordo <= NTSCDec(snaTmp("st_base2")) Then
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val2"))) / 100)
            ElseIf NTSCDec(snaTmp("st_base3")) > 0 And dPesolordo <= NTSCDec(snaTmp("st_base3")) Then
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val3"))) / 100)
            ElseIf NTSCDec(snaTmp("st_base4")) > 0 And dPesolordo <= NTSCDec(snaTmp("st_base4")) Then
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val4"))) / 100)
            ElseIf NTSCDec(snaTmp("st_base5")) > 0 And dPesolordo <= NTSCDec(snaTmp("st_base5")) Then
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val5"))) / 100)
            ElseIf NTSCDec(snaTmp("st_base6")) > 0 And dPesolordo <= NTSCDec(snaTmp("st_base6")) Then
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val6"))) / 100)
            ElseIf NTSCDec(snaTmp("st_base7")) > 0 And dPesolordo <= NTSCDec(snaTmp("st_base7")) Then
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val7"))) / 100)
            ElseIf NTSCDec(snaTmp("st_base8")) > 0 And dPesolordo <= NTSCDec(snaTmp("st_base8")) Then
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val8"))) / 100)
            ElseIf NTSCDec(snaTmp("st_base8")) > 0 And dPesolordo > NTSCDec(snaTmp("st_base8")) Then
                ' A weight above st_base8 uses st_val9, again only when st_base8 is positive.
                dRet = dRet + ((dTotmerce * NTSCDec(snaTmp("st_val9"))) / 100)
            Else
            End If
            ' The same st_minimo floor as in ValorePercentuali applies here.
            If dRet < NTSCDec(snaTmp("st_minimo")) Then
                dRet = NTSCDec(snaTmp("st_minimo"))
            End If
            '
            Return dRet
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

    '-------------------------------------------------------------------------------------
    Overridable Function CalcolaDataValuta(ByVal strDitta As String, ByRef nCodbanc As Integer, ByVal lContobanca As Integer, ByVal nCodcauc As Integer, ByVal strDatreg As String, ByRef bNontrovato As Boolean) As String
        '-------------------------------------------------------------------------------------
        Dim dtmDataAdd As DateTime           ' data x aggiungere
        ' Receives the bank condition rows filled by GetCondban; only the first row is read.
        Dim dttCondban As New DataTable
        Dim nI As Integer = 0
        Dim nj As Integer = 0
        Dim nk As Integer = 0
        Dim nn As Integer = 0
        Dim nMaxValu As Integer = 0         'numero di giorni di fisso
        Dim strIndicatore As String = ""    'di aggiunta o di sottrazione
        Dim strValfiss As String = ""
        Try
            ' Set at the start and cleared once a value date is computed.
            bNontrovato = True
            'a] verifico se ho la banca
            If nCodbanc = 0 And lContobanca = 0 Then
                ' With neither a bank code nor a bank account, no conditions can be looked up, so
                ' the registration date comes back unchanged and bNontrovato stays True.
                Return strDatreg
            End If
            ' nCodbanc is ByRef, so a bank code found from the account is also passed back to the
            ' caller.
            If nCodbanc = 0 And lContobanca > 0 Then
                If Not oCldComm.GetBancaFromConto(strDitta, lContobanca, nCodbanc) Then
                    Return strDatreg
                End If
            End If
            'b] cerco data valuta caus.banca
            If Not oCldComm.GetCondban(strDitta, nCodbanc, nCodcauc, dttCondban) Then
                ' Conditions are looked up for the pair of bank and bank causal nCodcauc. A failed
                ' lookup or an empty result falls back to the registration date.
                Return strDatreg
            End If
            If dttCondban.Rows.Count = 0 Then
                'non trovato:esco
                dttCondban.Clear()
                Return strDatreg
            End If
            ' cb_avaind holds the direction, cb_valfiss the kind of day count (S, N or D) and
            ' cb_ggvalu the number of days. A "-" indicator negates the count, so the date moves
            ' backward.
            strIndicatore = dttCondban.Rows(0)("cb_avaind").ToString
            strValfiss = dttCondban.Rows(0)("cb_valfiss").ToString
            nI = NTSCInt(dttCondban.Rows(0)("cb_ggvalu"))
            ' The values are copied out before the table is cleared, and the table is not read
            ' after this point.
            dttCondban.Clear()
            'c] indicatore segno
            If strIndicatore = "-" Then nI = nI * -1
            ' bNontrovato becomes False only for one of the three known kinds. Any other
            ' cb_valfiss leaves it True and falls through to the final return of the unchanged
            ' date.
            bNontrovato = Not (strValfiss = "S" Or strValfiss = "N" Or strValfiss = "D")
            ' S counts calendar days. Example: 3 days from a Friday ends on the following Monday,
            ' and -3 days from a Friday ends on the Tuesday before.
            If strValfiss = "S" Then
                'gg solari
                Return DateAdd("d", nI, NTSCDate(strDatreg)).ToShortDateString
            ElseIf strValfiss = "N" Then
                'gg lavorativi
                nMaxValu = nI
                ' nn is a one-day step forward or back. A count of zero makes the loop run no
                ' times, so the registration date itself is returned.
                nn = Math.Sign(nMaxValu)
                dtmDataAdd = NTSCDate(strDatreg)
                ' Each counted day is one step. A step that lands on a weekend is pushed once or
                ' twice more in the same direction, so every counted day ends on a weekday; the
                ' starting date itself is never checked.
                For nk = 1 To Math.Abs(nMaxValu)
                    dtmDataAdd = DateAdd("d", nn, dtmDataAdd)
                    nj = Weekday(dtmDataAdd, FirstDayOfWeek.Sunday)
                    ' Weekday with Sunday first gives 1 for Sunday and 7 for Saturday. Example: 2
                    ' working days from a Friday: the first step hits Saturday, moves to Sunday,
                    ' then to Monday; the second step gives Tuesday.
                    If nj = 1 Or nj = 7 Then
                        dtmDataAdd = DateAdd("d", nn, dtmDataAdd)
                        nj = Weekday(dtmDataAdd, FirstDayOfWeek.Sunday)
                        If nj = 1 Or nj = 7 Then
                            dtmDataAdd = DateAdd("d", nn, dtmDataAdd)
                        End If
                    End If
                Next
                ' ToShortDateString formats with the current culture, so callers parsing the
                ' result depend on that same culture.
                Return dtmDataAdd.ToShortDateString
            ElseIf strValfiss = "D" Then
                'gg domenicali
                nMaxValu = nI
                ' D skips only Sundays, and Saturdays count as ordinary days.
                nn = Math.Sign(nMaxValu)
                dtmDataAdd = NTSCDate(strDatreg)
                For nk = 1 To Math.Abs(nMaxValu)
                    dtmDataAdd = DateAdd("d", nn, dtmDataAdd)
                    nj = Weekday(dtmDataAdd, FirstDayOfWeek.Sunday)
                    ' A step that lands on Sunday moves one more day. Example: 1 day from a
                    ' Saturday lands on Sunday and becomes Monday; -1 day from a Monday lands on
                    ' Sunday and becomes Saturday.
                    If nj = 1 Then
                        dtmDataAdd = DateAdd("d", nn, dtmDataAdd)
                        nj = Weekday(dtmDataAdd, FirstDayOfWeek.Sunday)
                        If nj = 1 Then
                            dtmDataAdd = DateAdd("d", nn, dtmDataAdd)
                        End If
                    End If
                Next
                Return dtmDataAdd.ToShortDateString
            Else

            End If
            ' Reached only for an unrecognised cb_valfiss, with bNontrovato still True.
            Return strDatreg    'errore
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

    '-------------------------------------------------------------------------------------
    Overridable Function ConvImpEur(ByVal bPrzun As Boolean, ByVal dImportoin As Decimal, ByVal nCodVal As Integer, ByVal dtDataValidita As DateTime, ByRef dCambiout As Decimal, Optional ByVal bCancel As Boolean = False) As Decimal
        '-------------------------------------------------------------------------------------
        Try
            ' Passes the call straight to oCldComm. dCambiout is ByRef, so whatever that call sets
            ' in it reaches the caller.
            Return oCldComm.ConvImpEur(bPrzun, dImportoin, nCodVal, dtDataValidita, dCambiout, bCancel)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

    'Ritorna . T= si può cancellare , F = no
    '-------------------------------------------------------------------------------------
    Overridable Function TestPreCancellaRegistrazione(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Int32, ByVal strPnint As String, ByVal bTestAncheLGRI As Boolean, ByRef strError As String) As Boolean
        '-------------------------------------------------------------------------------------
        Dim dttScad As New DataTable
        Try
            ' Runs the full check with a local table for the scadenze that the last check may
            ' fill. Callers of this form get only the True/False answer and strError, where True
            ' means the registration may be deleted.
            Return TestPreCancellaRegistrazioneEx(strDitta, strDatreg, lNumreg, strPnint, bTestAncheLGRI, strError, dttScad)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        Finally
            ' The local table is cleared in Finally, so it is emptied whether the check passes,
            ' fails or throws.
            dttScad.Clear()
        End Try
    End Function
    'Ritorna . T= si può cancellare , F = no
    '-------------------------------------------------------------------------------------
    Overridable Function TestPreCancellaRegistrazioneEx(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Int32, ByVal strPnint As String, ByVal bTestAncheLGRI As Boolean, ByRef strError As String, ByRef dttScad As DataTable) As Boolean
        '-------------------------------------------------------------------------------------
        Dim bTrovato As Boolean
        Try
            ' strError is reset so it is empty when True is returned. Each check that finds linked
            ' data sets a message and returns False at once, so only the first blocking reason is
            ' reported and later checks do not run.
            strError = ""
            ' The libro giornale and registro IVA print checks run only when bTestAncheLGRI is
            ' set. Their messages are built here rather than through ScriviLog.
            If bTestAncheLGRI Then
                'se già stampato
                bTrovato = oCldComm.TestPreCancellaRegInLG(strDitta, strDatreg, lNumreg, strPnint)
                If bTrovato Then
                    strError = oApp.Tr(Me, 128256014361644000, "La registrazione di Prima Nota del |" & NTSCDate(strDatreg).ToShortDateString & "| numero |" & lNumreg & "|." & vbCrLf & "E' stata stampata sul libro giornale. Eliminazione registrazione non effettuata.") 'CLELBMENU 03
                    Return False
                End If
                bTrovato = oCldComm.TestPreCancellaRegInRI(strDitta, strDatreg, lNumreg, strPnint)
                If bTrovato Then
                    strError = oApp.Tr(Me, 128256014378804000, "La registrazione di Prima Nota del |" & NTSCDate(strDatreg).ToShortDateString & "| numero |" & lNumreg & "|." & vbCrLf & "E' stata stampata sul registro IVA. Eliminazione registrazione non effettuata.") 'CLELBMENU 04
                    Return False
                End If
            End If
            'se esistono ritenute
            bTrovato = oCldComm.TestPreCancellaRegInRitenut(strDitta, strDatreg, lNumreg)
            ' From here on, each check passes ScriviLog a key that selects the table description
            ' in the message. A key with no matching Case there leaves the description blank.
            If bTrovato Then
                strError = ScriviLog("RITENUT", strDatreg, lNumreg)
                Return False
            End If
            'se esistono pagamenti per compensi professionisti
            bTrovato = oCldComm.TestPreCancellaRegInPagcomp(strDitta, strDatreg, lNumreg)
            If bTrovato Then
                strError = ScriviLog("PAGCOMP", strDatreg, lNumreg)
                Return False
            End If
            'se esistono movimenti di cespiti
            bTrovato = oCldComm.TestPreCancellaRegInMovcesp(strDitta, strDatreg, lNumreg)
            If bTrovato Then
                strError = ScriviLog("MOVCESP", strDatreg, lNumreg)
                Return False
            End If
            'se esistono fatture da professionisti
            bTrovato = oCldComm.TestPreCancellaRegInPrfatt(strDitta, strDatreg, lNumreg)
            If bTrovato Then
                strError = ScriviLog("PRFATT", strDatreg, lNumreg)
                Return False
            End If
            '
            'se esistono campi riferimenti per incassi e pagamenti di prof.
            bTrovato = oCldComm.TestPreCancellaRegInPrincpag(strDitta, strDatreg, lNumreg)
            If bTrovato Then
                strError = ScriviLog("PRINCPAG", strDatreg, lNumreg)
                Return False
            End If
            'se esistono riferimenti alla registrazione da cancellare nei movimenti usati
            bTrovato = oCldComm.TestPreCancellaRegInMovusat(strDitta, strDatreg, lNumreg)
            If bTrovato Then
                strError = ScriviLog("MOVUSAT", strDatreg, lNumreg)
                Return False
            End If
            'se esistono riferimenti alla registrazione da cancellare nei movimenti di contabilità analitica agganciati tasks del Project Management
            bTrovato = oCldComm.TestPreCancellaRegInTasks(strDitta, strDatreg, lNumreg)
            If bTrovato Then
                ' The Project Management tasks check reports under the key PRIANA.
                strError = ScriviLog("PRIANA", strDatreg, lNumreg)
                Return False
            End If
            'se esistono riferimenti alla registrazione da cancellare nei movimenti di contabilità analitica con data registrazione non superiore alla data ultimo aggiornamento CA indicata in anagrafica ditta
            bTrovato = oCldComm.TestPreCancellaRegInPriana2(strDitta, strDatreg, lNumreg)
            If bTrovato Then
                strError = ScriviLog("PRIANA2", strDatreg, lNumreg)
                Return False
            End If
            'se esistono riferimenti alla registrazione da cancellare nei movimenti Incassi/Pagamenti differiti
            bTrovato = oCldComm.TestPreCancellaRegInAbpd(strDitta, strDatreg, lNumreg)
            If bTrovato Then
                strError = ScriviLog("ABPD", strDatreg, lNumreg)
                Return False
            End If
            'se esistono scadenze saldate in data >= registrazione
            bTrovato = oCldComm.TestPreCancellaRegInScaden(strDitta, strDatreg, lNumreg, dttScad)
            ' This last check is the only one given dttScad, which is ByRef. Whatever the data
            ' layer puts in it stays visible to callers of the Ex form.
            If bTrovato Then
                strError = ScriviLog("SCAD", strDatreg, lNumreg)
                Return False
            End If
            'ok si può cancellare
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

    '-------------------------------------------------------------------------------------
    Overridable Function ScriviLog(ByVal strStringa As String, ByVal strDatreg As String, ByVal lNumreg As Int32) As String
        '-------------------------------------------------------------------------------------
        Dim strStringerror As String = ""
        Dim strNometabella As String = ""
        Try
            ' Maps the check key to a translated table description; an unknown key leaves
            ' strNometabella empty.
            Select Case strStringa
                Case "RITENUT"
                    strNometabella = oApp.Tr(Me, 128177379117119071, "Compensi professionisti")
                Case "PAGCOMP"
                    strNometabella = oApp.Tr(Me, 128177379419468626, "Pagamenti compensi professionisti")
                Case "PRFATT"
                    strNometabella = oApp.Tr(Me, 128177379403687073, "Fatture professionisti")
                Case "PRINCPAG"
                    strNometabella = oApp.Tr(Me, 128177379382436665, "Incassi/pagamenti professionisti")
                Case "MOVCESP"
                    strNometabella = oApp.Tr(Me, 128177379361967522, "Movimentazioni cespiti")
                Case "MOVUSAT"
                    strNometabella = oApp.Tr(Me, 128177379344467186, "Movimenti beni usati")
                Case "PRIANA"
                    strNometabella = oApp.Tr(Me, 128177379320091718, "Movimenti di contabilità analitica agganciati tasks del Project Management")
                Case "PRIANA2"
                    strNometabella = oApp.Tr(Me, 129235901966093750, "Movimenti di contabilità analitica con data registrazione non superiore alla data ultimo aggiornamento CA indicata in anagrafica ditta")
                Case "ABPD"
                    strNometabella = oApp.Tr(Me, 129628022402050781, "Incassi/pagamenti differiti  non ancora scaduti")
                Case "SCAD"
                    strNometabella = oApp.Tr(Me, 130415144141303745, "Scadenze saldate in data uguale o successiva a quella della registrazione")

            End Select
            ' The message carries the table description, the registration date reformatted as a
            ' short date, and the registration number.
            strStringerror = oApp.Tr(Me, 128177379766194033, "Esistono dati in '|" & strNometabella & "|'" & vbCrLf & _
                                                                "relativi alla registrazione di Prima Nota del |" & NTSCDate(strDatreg).ToShortDateString & "| numero |" & _
                                                                lNumreg & "|." & vbCrLf & "Eliminazione registrazione non effettuata.")
            Return strStringerror
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
        Return strStringerror
    End Function

    '-------------------------------------------------------------------------------------
    Overridable Function CancellaRegistrazione(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Int32, ByVal strPnInt As String) As Boolean
        '-------------------------------------------------------------------------------------
        Dim bModuliSupDitta As Boolean = False
        Try
            ' ModuliSupDittaDitt returns a bit mask for the company. Only the 2097152 bit is
            ' tested, and its state is passed on as bModuliSupDitta.
            If (ModuliSupDittaDitt(strDitta) And 2097152) <> 0 Then
                bModuliSupDitta = True
            End If
            ' None of the TestPreCancellaRegistrazione checks run here; the deletion goes directly
            ' to oCldComm, and its result is returned as is.
            Return oCldComm.CancellaRegistrazione(strDitta, strDatreg, lNumreg, strPnInt, bModuliSupDitta)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

End Class
