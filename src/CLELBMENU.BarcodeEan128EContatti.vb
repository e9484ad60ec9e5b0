' Reads an EAN-128 barcode into a DataTable of (tipo, valore) rows, and links organizations to
' contacts. For each identifier, IdentificaTipoMarcatore finds where the identifier and its data
' end, from a fixed length or by scanning a parallel token array with TrovaFineMarcatore.
' AssociaDato stores the piece as a typed row, using ConvertiData for dates. Once all pieces are
' stored, ControlliFinaliDati derives missing values and applies the multiplier and lot rules.
' InizializzaContatti loads organizations and passes each to CollegaOrganizzazioneAContatto. Every
' method routes exceptions through GestError and either rethrows them or raises a remote event,
' depending on GestErrorCallThrow.
Imports System.Reflection
Imports SytaVan.CLN__STD

Partial Public Class CLELBMENU
    Inherits CLE__BASN

#Region " TRASCODIFICA BARCODE EAN128"

    ''' <summary>
    ''' Sets nPosEnd to the index just past the identifier and nPosEndDato to the index just past
    ''' its data. The identifier is chosen from the two characters at nPosStart, and sometimes four.
    ''' nCharX is the offset between string positions and indexes in strEAN128Parts: it grows by one
    ''' for each terminator token found, because that token fills a slot in the array but not in the
    ''' string. For example, "0112345678901234" at position 0 gives nPosEnd 2 and nPosEndDato 16. An
    ''' unrecognised code leaves both outputs unchanged.
    ''' </summary>
    Public Overridable Sub TrascodificaBarcodeEan128_IdentificaTipoMarcatore(ByVal strBarcodeEAN128 As String, ByVal strEAN128Parts() As String, ByVal nPosStart As Integer, ByRef nPosEnd As Integer, ByRef nPosEndDato As Integer, ByRef nCharX As Integer)
        Try
            Dim strCode As String
            ' If fewer than two characters remain, Substring throws and the catch block handles
            ' it.
            strCode = strBarcodeEAN128.Substring(nPosStart, 2)
            If strCode = "00" Then
                nPosEnd = nPosStart + 2
                nPosEndDato = nPosEnd + 18
            ElseIf strCode = "01" OrElse strCode = "02" Then
                nPosEnd = nPosStart + 2
                nPosEndDato = nPosEnd + 14
            ElseIf strCode = "10" OrElse strCode = "21" OrElse strCode = "22" OrElse _
                    strCode = "23" OrElse strCode = "24" OrElse strCode = "25" OrElse _
                    strCode = "37" OrElse strCode = "40" OrElse strCode = "42" OrElse _
                    strCode = "90" OrElse strCode = "91" OrElse strCode = "92" OrElse _
                    strCode = "93" OrElse strCode = "94" OrElse strCode = "95" OrElse _
                    strCode = "96" OrElse strCode = "97" OrElse strCode = "98" OrElse strCode = "99" Then
                nPosEnd = nPosStart + 2
                ' Variable-length data ends at the next terminator token. With nPosEnd 2, nCharX 0
                ' and a terminator at array index 10, nPosEndDato is 10 and nCharX becomes 1. A -1
                ' result stays at or below -1 after subtracting nCharX, so the data then runs to
                ' the end of the string.
                nPosEndDato = TrascodificaBarcodeEan128_TrovaFineMarcatore(strEAN128Parts, nPosEnd + nCharX) - nCharX
                If nPosEndDato > -1 Then
                    nCharX += 1
                Else
                    nPosEndDato = strBarcodeEAN128.Length
                End If
            ElseIf strCode = "11" OrElse strCode = "13" OrElse _
                    strCode = "15" OrElse strCode = "17" Then
                nPosEnd = nPosStart + 2
                nPosEndDato = nPosEnd + 6
            ElseIf strCode = "20" Then
                nPosEnd = nPosStart + 2
                nPosEndDato = nPosEnd + 2
            ElseIf strCode = "31" OrElse strCode = "32" OrElse strCode = "33" OrElse _
                    strCode = "34" OrElse strCode = "35" OrElse strCode = "36" Then
                ' These identifiers take four characters, and the fourth digit is read later by
                ' AssociaDato as a decimal exponent.
                nPosEnd = nPosStart + 4
                nPosEndDato = nPosEnd + 6
            ElseIf strCode = "41" Then
                ' Code 41 is treated as a three-character identifier followed by 13 data
                ' characters.
                nPosEnd = nPosStart + 3
                nPosEndDato = nPosEnd + 13
            ElseIf strCode = "80" Then
                nPosEnd = nPosStart + 4
                ' Only the four-character form tells these identifiers apart. An unlisted 80xx
                ' code leaves nPosEndDato unchanged.
                strCode = strBarcodeEAN128.Substring(nPosStart, 4)
                If strCode = "8001" OrElse strCode = "8003" Then
                    nPosEndDato = nPosEnd + 14
                ElseIf strCode = "8002" OrElse strCode = "8004" Then
                    nPosEndDato = TrascodificaBarcodeEan128_TrovaFineMarcatore(strEAN128Parts, nPosEnd + nCharX) - nCharX
                    If nPosEndDato > -1 Then
                        nCharX += 1
                    Else
                        nPosEndDato = strBarcodeEAN128.Length
                    End If
                ElseIf strCode = "8005" Then
                    nPosEndDato = nPosEnd + 6
                End If
            ElseIf strCode = "81" Then
                nPosEnd = nPosStart + 4
                strCode = strBarcodeEAN128.Substring(nPosStart, 4)
                If strCode = "8100" Then
                    nPosEndDato = nPosEnd + 6
                ElseIf strCode = "8101" Then
                    nPosEndDato = nPosEnd + 10
                ElseIf strCode = "8102" Then
                    nPosEndDato = nPosEnd + 2
                End If
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first index at or after nStart whose upper-cased token is APPS, MENU, F8 or
    ''' strMarcatoreEan128. It returns -1 when no token matches or when nStart is past the end of
    ''' the array.
    ''' </summary>
    Public Overridable Function TrascodificaBarcodeEan128_TrovaFineMarcatore(ByVal strEAN128() As String, ByVal nStart As Integer) As Integer
        Try
            For c As Integer = nStart To strEAN128.Length - 1
                Select Case strEAN128(c).ToUpper
                    Case "APPS", "MENU", "F8", strMarcatoreEan128
                        Return c
                End Select
            Next c
            Return -1
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Adds rows as {tipo, valore}, so dttDati must have those two columns in that order. Codes not
    ''' listed here, other than those starting with 310, add nothing.
    ''' </summary>
    Public Overridable Sub TrascodificaBarcodeEan128_AssociaDato(ByVal strCode As String, ByVal strDato As String, ByVal dttDati As DataTable)
        Try
            Select Case strCode
                Case "10"
                    dttDati.Rows.Add(New Object() {"Lotto", strDato})

                Case "11"
                    dttDati.Rows.Add(New Object() {"DataProduzione", TrascodificaBarcodeEan128_ConvertiData(strDato, False)})

                Case "15"
                    ' For the consumption and expiry dates, day 00 means the end of the month. For
                    ' the production date it means the first day.
                    dttDati.Rows.Add(New Object() {"DataConsumoEntroIl", TrascodificaBarcodeEan128_ConvertiData(strDato, True)})

                Case "17"
                    dttDati.Rows.Add(New Object() {"DataScadenza", TrascodificaBarcodeEan128_ConvertiData(strDato, True)})

                Case "21"
                    dttDati.Rows.Add(New Object() {"Matricola", strDato})

                Case "37"
                    ' The raw text is stored here and applied only once all pieces are in, because
                    ' the quantity and package rows may not exist yet.
                    dttDati.Rows.Add(New Object() {"Moltiplicatore", strDato}) ' verrà sistemato al termine della trasformazione

                Case Else
                    ' A Quantita row must already exist, or indexing (0) throws. Example: "3102"
                    ' with data "001250" gives 1250 / 10^2 = 12.5.
                    If strCode.StartsWith("310") Then
                        ' modifica quantità, trase 310...
                        dttDati.Select("tipo = 'Quantita'")(0)("valore") = NTSCDec(Convert.ToDouble(NTSCDec(strDato)) / (10 ^ NTSCInt(strCode.Substring(3, 1))))
                    End If

            End Select
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Applies the final checks using the current company.
    ''' </summary>
    Public Overridable Function TrascodificaBarcodeEan128_ControlliFinaliDati(ByVal dttDati As DataTable) As Boolean
        Try
            Return TrascodificaBarcodeEan128_ControlliFinaliDati(dttDati, strDittaCorrente)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Overridable Function TrascodificaBarcodeEan128_ControlliFinaliDati(ByVal dttDati As DataTable, ByVal strDitta As String) As Boolean
        Dim dtr As DataRow
        Try
            Dim retObj As Object = Nothing
            Dim args(1) As Object, InvokeArgs As ArrayList
            args(0) = dttDati : args(1) = strDitta
            InvokeArgs = New ArrayList(args)
            ' A custom class may replace this whole method. When CheckInvokeCustomFunction returns
            ' True, its result is returned and none of the steps below run.
            If CheckInvokeCustomFunction(CustomClass, Me, MethodInfo.GetCurrentMethod, InvokeArgs, retObj) Then
                Return retObj
            End If

            Dim dtrDataConsumoEntroIl() As DataRow
            ' If the barcode has a consumption date but no expiry date, the consumption date is
            ' copied as the expiry date.
            dtrDataConsumoEntroIl = dttDati.Select("tipo = 'DataConsumoEntroIl'")
            If dtrDataConsumoEntroIl.Length > 0 Then
                If dttDati.Select("tipo = 'DataScadenza'").Length = 0 Then
                    dttDati.Rows.Add(New Object() {"DataScadenza", dtrDataConsumoEntroIl(0)("valore")})
                End If
            End If

            Dim dtrMoltiplicatore() As DataRow
            dtrMoltiplicatore = dttDati.Select("tipo = 'Moltiplicatore'")
            ' Both Quantita and Colli rows must exist when a multiplier is present, otherwise
            ' indexing (0) throws. Example: Quantita 12.5, Colli 2 and Moltiplicatore "3" give
            ' 37.5 and 6.
            If dtrMoltiplicatore.Length > 0 Then
                dtr = dttDati.Select("tipo = 'Quantita'")(0)
                dtr("valore") = NTSCDec(dtr("valore")) * NTSCDec(dtrMoltiplicatore(0)("valore"))
                dtr = dttDati.Select("tipo = 'Colli'")(0)
                dtr("valore") = NTSCDec(dtr("valore")) * NTSCDec(dtrMoltiplicatore(0)("valore"))
            End If

            Dim dtrLotto() As DataRow
            dtrLotto = dttDati.Select("tipo = 'Lotto'")
            If dtrLotto.Length > 0 Then
                Dim dttLotti As New DataTable
                ' Reads the company record. When its ac_lotti2 value is "N", the lot must be a
                ' non-negative number of at most nine digits.
                oCldComm.ValCodiceDb(strDitta, strDitta, "ANADITAC", "S", "", dttLotti, "", "", "")
                If dttLotti.Rows.Count > 0 AndAlso _
                        NTSCStr(dttLotti.Rows(0)("ac_lotti2")) = "N" Then
                    ' Leading zeros are stripped before the checks. An all-zero lot becomes empty,
                    ' fails IsNumeric and is rejected.
                    dtrLotto(0)("valore") = NTSCStr(dtrLotto(0)("valore")).TrimStart(New Char() {"0"c})
                    If Not IsNumeric(dtrLotto(0)("valore")) OrElse _
                            NTSCInt(dtrLotto(0)("valore")) < 0 OrElse _
                            NTSCStr(dtrLotto(0)("valore")).Length > 9 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130615713195008418, "Il lotto |'" & NTSCStr(dtrLotto(0)("valore")) & "' non è valido per la gestione numerica dei lotti")))
                        ' An invalid lot is reported and its row removed, and the rest of the data
                        ' is still accepted.
                        dtrLotto(0).Delete()
                    Else
                        ' A valid lot is stored in a fixed width of nine digits, so "000123"
                        ' becomes "000000123".
                        dtrLotto(0)("valore") = NTSCStr(dtrLotto(0)("valore")).PadLeft(9, "0"c)
                    End If
                End If
            End If

            ' Commits the changes, so the deleted lot row leaves the table and every row's state
            ' is reset.
            dttDati.AcceptChanges()

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads a YYMMDD string, adding 2000 to the year. Day 00 gives the last day of the month when
    ''' bFineMeseSeGiorno0 is set (first of the next month minus one day, so February 00 in a leap
    ''' year gives the 29th), and the first day otherwise. An out-of-range month or day makes the
    ''' DateTime constructor throw, and the catch block handles it.
    ''' </summary>
    Public Overridable Function TrascodificaBarcodeEan128_ConvertiData(ByVal strDate As String, ByVal bFineMeseSeGiorno0 As Boolean) As DateTime
        Try
            Dim nAnno As Integer, nMese As Integer, nGiorno As Integer
            nAnno = NTSCInt(strDate.Substring(0, 2)) + 2000
            nMese = NTSCInt(strDate.Substring(2, 2))
            nGiorno = NTSCInt(strDate.Substring(4, 2))
            If nGiorno = 0 Then
                If bFineMeseSeGiorno0 Then
                    Return New DateTime(nAnno, nMese, 1).AddMonths(1).AddDays(-1)
                Else
                    Return New DateTime(nAnno, nMese, 1)
                End If
            Else
                Return New DateTime(nAnno, nMese, nGiorno)
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

#End Region

#Region " Collegamento tra Contatti e Organizzazioni"

    ''' <summary>
    ''' Runs only when no contacts exist yet and organizations do. It clears the contact links on
    ''' organizations, loads them, then links each one in turn. Any step that returns False ends the
    ''' method without a message.
    ''' </summary>
    Public Overridable Sub InizializzaContatti()
        Try
            Dim dttOrganig As DataTable = Nothing
            Dim dtrOrganig As DataRow
            If oCldComm.VerificaPresenzaContatti() Then
                Exit Sub
            End If
            If Not oCldComm.VerificaPresenzaOrganizzazioni() Then
                Exit Sub
            End If
            If Not oCldComm.AzzeraContattiSuOrganizzazioni() Then
                Exit Sub
            End If
            If Not oCldComm.CaricaOrganizzazioni(dttOrganig) Then
                Exit Sub
            End If
            For Each dtrOrganig In dttOrganig.Rows
                CollegaOrganizzazioneAContatto(dtrOrganig)
            Next
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' With both name fields empty, a new contact is created at once. Otherwise it searches for
    ''' contacts whose name matches exactly, scores each one, and links the organization to the best
    ''' candidate. If no candidate qualifies, a new contact is created.
    ''' </summary>
    Public Overridable Function CollegaOrganizzazioneAContatto(ByVal dtrOrganig As DataRow) As Boolean
        Try
            Dim dttContatti As DataTable = Nothing
            Dim dtrContattoMigliore As DataRow = Nothing
            Dim nTentativoPrecedente As Integer = 0, nTentativo As Integer, nScartaGeneriche As Integer
            Dim dtr As DataRow
            If NTSCStr(dtrOrganig("og_descont")).Trim = "" AndAlso _
                        NTSCStr(dtrOrganig("og_descont2")).Trim = "" Then
                ' creo nuovo contatto, senza collegamento col most
                oCldComm.CreaNuovoContatto(dtrOrganig)
                Return True
            End If

            ' cerco un contatto con Nome-cognome COME l'organizzazione
            If Not oCldComm.CercaContattiPerNomeCognomeEsatto(NTSCStr(dtrOrganig("og_descont")), NTSCStr(dtrOrganig("og_descont2")), dttContatti) Then
                Return False
            End If

            ' cerco tra tutti i contatti trovati se ce n'è uno che si collega
            '  e ricerco quello col punteggio massimo su cui poter collegare l'organizz.
            For Each dtr In dttContatti.Rows
                ' Reset before each call so that scores from the previous candidate do not carry
                ' over.
                nTentativo = 0
                nScartaGeneriche = 0
                ControllaPunteggioCollegamento(dtrOrganig, dtr, nTentativo, nScartaGeneriche)
                ' A candidate qualifies only with a score above 2 and no generic-discard flag. The
                ' strict comparison keeps the first of equal scores, so scores 3, 5, 5 select the
                ' second contact.
                If nScartaGeneriche = 0 AndAlso _
                        nTentativo > nTentativoPrecedente AndAlso nTentativo > 2 Then
                    ' evito di collegare le organizzazioni col flag G se non ha una identica corrispondenza
                    dtrContattoMigliore = dtr
                    nTentativoPrecedente = nTentativo
                End If
            Next

            ' se non ho trovato nessun contatto gli apro un esercente nuovo, altrimenti collego col massimo punteggio
            If dtrContattoMigliore Is Nothing Then
                oCldComm.CreaNuovoContatto(dtrOrganig)
            Else
                oCldComm.CollegaOrganizzazioneAContatto(dtrOrganig, dtrContattoMigliore)
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

#End Region

End Class
