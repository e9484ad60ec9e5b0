' Supports lot and analytic-accounting handling for document rows. WriPriana2_TestContoCa checks
' one analytic account row against the dimensions supplied for a posting and reports the first
' missing one. CreaAnalottiDaLottox returns the id of an existing lot for an article and lot code,
' or has oCldComm create one. CreaAnalottiDaDoc builds a lot code for a document row from up to
' four sections defined in the article's TABLOTX entry. Each section comes from
' CreaAnalottiDaDoc_CompilaSezione, and the finished code is passed with the computed expiry date
' to oCldComm for storage. Every method sends errors through GestError and either rethrows them as
' NTSException or raises a remote event, in which case the Boolean result is False.
Imports System.Data.Common
Partial Public Class CLELBMENU
    Inherits CLE__BASN

    ''' <summary>
    ''' Only the first row of dttAnagca is checked. Each ac_rich* flag set to "S" requires the
    ''' matching argument to be nonzero or non-blank. Checks run in a fixed order, and the first
    ''' failure appends header plus reason to strErr and returns False, so one call adds at most one
    ''' message. strErr is never cleared here, so earlier text is kept.
    ''' </summary>
    Public Overridable Function WriPriana2_TestContoCa(ByRef dttAnagca As System.Data.DataTable, strDescrMsg As String, nCodcena As Integer, strLinea As String, lCommeca As Integer, nCoddivi As Integer, lCodstab As Integer, lCodcli As Integer, strCodart As String, nFaseArt As Integer, strDatini As String, strDatfin As String, bChiusureAnnuali As Boolean, ByRef strErr As String) As Boolean
        Dim strHeader As String = ""
        Dim dtrCaAnagra As DataRow
        Try
            ' The header reads Rows(0) before any check, so an empty dttAnagca throws here and
            ' goes to the error handler.
            strHeader = oApp.Tr(Me, 129290939164570312, "ATTENZIONE: errore in fase di scrittura 'Contabilità analitica duplice contabile' sulla riga del |" & strDescrMsg & "|:" & vbCrLf & _
                                                        "Il conto di CA |" & dttAnagca.Rows(0).Item("ac_conto").ToString & "| ")
            dtrCaAnagra = dttAnagca.Rows(0)
            If CLN__STD.NTSCStr(dtrCaAnagra.Item("ac_richcena")) = "S" And nCodcena = 0 Then
                strErr &= strHeader & oApp.Tr(Me, 129290323895390625, "è gestito a centro ma non è indicata tale informazione")
                Return False
            End If
            If CLN__STD.NTSCStr(dtrCaAnagra.Item("ac_richcomm")) = "S" And lCommeca = 0 Then
                strErr &= strHeader & oApp.Tr(Me, 129290324781777344, "è gestito a commessa non è indicata tale informazione")
                Return False
            End If
            If CLN__STD.NTSCStr(dtrCaAnagra.Item("ac_richcfam")) = "S" And strLinea.Trim = "" Then
                strErr &= strHeader & oApp.Tr(Me, 129290325076015625, "è gestito a linea/famiglia ma non è indicata tale informazione")
                Return False
            End If
            If CLN__STD.NTSCStr(dtrCaAnagra.Item("ac_richdivi")) = "S" And nCoddivi = 0 Then
                strErr &= strHeader & oApp.Tr(Me, 129290325373613281, "è gestito a divisione ma non è indicata tale informazione")
                Return False
            End If
            If CLN__STD.NTSCStr(dtrCaAnagra.Item("ac_richstab")) = "S" And lCodstab = 0 Then
                strErr &= strHeader & oApp.Tr(Me, 129290325572890625, "è gestito a stabilimento/filiale/negozio ma non è indicata tale informazione")
                Return False
            End If
            If CLN__STD.NTSCStr(dtrCaAnagra.Item("ac_richcli")) = "S" And lCodcli = 0 Then
                strErr &= strHeader & oApp.Tr(Me, 129290325981201172, "è gestito a cliente CA ma non è indicata tale informazione")
                Return False
            End If
            If CLN__STD.NTSCStr(dtrCaAnagra.Item("ac_richarti")) = "S" And strCodart.Trim = "" Then
                strErr &= strHeader & oApp.Tr(Me, 129290326760556641, "è gestito ad articolo ma non è indicata tale informazione")
                Return False
            End If
            ' A period-of-competence account needs different start and end dates, compared as
            ' strings. When bChiusureAnnuali is True the check is skipped, so equal dates pass.
            If CLN__STD.NTSCStr(dtrCaAnagra.Item("ac_accperi")) = "S" And strDatini = strDatfin And Not bChiusureAnnuali Then
                strErr &= strHeader & oApp.Tr(Me, 129290333330156250, "è gestito a 'periodo competenza economica' ma le date di inizio e fine competenza non sono diverse")
                Return False
            End If
            dtrCaAnagra = Nothing
            Return True
        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Shorter overload that uses the document date as the production date and an empty expiry
    ''' date.
    ''' </summary>
    Public Overridable Function CreaAnalottiDaLottox(strDitta As String, strCodart As String, strDatdoc As String, strLottox As String, strStatoProv As String, ByRef lId As Integer, ByRef strErr As String) As Boolean
        Try
            Return CreaAnalottiDaLottox(strDitta, strCodart, strDatdoc, strLottox, strStatoProv, lId, strErr, strDatdoc, "")
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns True with lId set to the id of the lot found or created; a blank strLottox gives
    ''' True with lId 0.
    ''' </summary>
    Public Overridable Function CreaAnalottiDaLottox(strDitta As String, strCodart As String, strDatdoc As String, strLottox As String, strStatoProv As String, ByRef lId As Integer, ByRef strErr As String, strDatProd As String, strDatScad As String) As Boolean
        Dim dttLotticx As New DataTable
        Dim argomenti As System.Collections.ArrayList
        Dim result As Object
        Try
            result = Nothing
            argomenti = New System.Collections.ArrayList(New Object() {strDitta, strCodart, strDatdoc, strLottox, strStatoProv, lId, strErr, strDatProd, strDatScad})
            ' A custom class may take over this method. The argument list is passed so the
            ' override can change values, and positions 5 and 6 are copied back to the ByRef lId
            ' and strErr before its result is returned.
            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod, argomenti, result) Then
                lId = CLN__STD.NTSCInt(argomenti(5))
                strErr = CLN__STD.NTSCStr(argomenti(6))
                Return result
            End If

            ' Outputs are reset only after the custom hook, so a handled call keeps the values the
            ' hook set.
            lId = 0
            strErr = ""
            If strLottox.Trim = "" Then
                Return True

            End If
            'Verifichiamo se il lottox esiste già in analotti
            oCldComm.ValCodiceDb(strLottox, strDitta, "ANALOTTIX", "S", "", dttLotticx, strCodart)
            ' The ANALOTTIX lookup is filtered by article as well as lot code, so the same lot
            ' code on another article is not matched. An existing match returns its alo_lotto
            ' without creating anything.
            If dttLotticx.Rows.Count > 0 Then
                lId = CLN__STD.NTSCInt(dttLotticx.Rows(0).Item("alo_lotto"))
                Return True
            End If
            dttLotticx.Clear()
            ' Reached only when no lot exists; the new lId, any strErr and the result all come
            ' from oCldComm.
            Return oCldComm.CreaAnalottiDaLottox(strDitta, strCodart, strDatdoc, strLottox, strStatoProv, lId, strErr, strDatProd, strDatScad)
        Catch err As Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(err, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(err, Me, "", oApp.InfoError)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the lot code for row dtrC of header dtrT and registers it, returning the code in
    ''' strLottoxOut. It returns True without creating anything when any of these holds: ec_magaz2
    ''' is set, the row type is not listed, the article has no lot table, the table row is missing,
    ''' or the built code is blank.
    ''' </summary>
    Public Overridable Function CreaAnalottiDaDoc(strDitta As String, ByRef dtrT As DataRow, ByRef dtrC As DataRow, ByRef strLottoxOut As String, ByRef strErr As String) As Boolean
        Dim strDatProd As String = ""
        Dim dttLotticx As New DataTable
        Dim nTablo As Integer = 0
        Dim strStatoProv As String = ""
        Dim lProgr As Integer = 0
        Dim strLottox As String = ""
        Dim dtDatProd As DateTime
        Dim dtDatScad As DateTime
        Dim cnTemp As DbConnection
        strErr = ""
        strLottoxOut = ""
        Try
            Try
                If CLN__STD.NTSCInt(dtrC.Item("ec_magaz2")) <> 0 Then Return True
                ' Only the listed row types get a lot; any other type returns True at once.
                Select Case CLN__STD.NTSCStr(dtrC.Item("ec_tipork"))
                    Case "O", "$", "H", "M", "T", "L"
                    Case Else
                        Return True
                End Select
                'Utilizziamo come data Produzione la data della conferma evasione
                dtDatProd = CLN__STD.NTSCDate(dtrT.Item("et_datdoc"))
                'Trasformiamo come stringa
                strDatProd = dtDatProd.ToShortDateString()
                oCldComm.ValCodiceDb(CLN__STD.NTSCStr(dtrC.Item("ec_codart")), strDitta, "ARTICO", "S", "", dttLotticx)
                If dttLotticx.Rows.Count > 0 Then
                    nTablo = CLN__STD.NTSCInt(dttLotticx.Rows(0).Item("ar_codtlox"))
                End If
                dttLotticx.Clear()
                ' An ar_codtlox of 0 means the article has no lot-code table.
                If nTablo = 0 Then Return True

                'Otteniamo il Piano delle Sezioni da tablotx
                oCldComm.ValCodiceDb(nTablo.ToString, strDitta, "TABLOTX", "N", "", dttLotticx)

                If dttLotticx.Rows.Count = 0 Then Return True
                'Prima teniamo in memoria la data prod dell'OF 
                dtDatProd = CLN__STD.NTSCDate(strDatProd)
                'Sommiamo i giorni di scadenza della tabella
                dtDatScad = dtDatProd.AddDays(CLN__STD.NTSCInt(dttLotticx.Rows(0).Item("tb_ggscad")))
                ' Expiry is the document date plus tb_ggscad days, so a value of 0 makes it equal
                ' the document date. From here on, strDatProd holds this expiry date, and that
                ' value is passed to CreaAnalottiDaLottoxDoc.
                strDatProd = dtDatScad.ToShortDateString()
                'Troviamo Id
                oCldComm.LottoxCreaID(strDitta, lProgr, cnTemp)
                ' Sections are built in order 1 to 4, each receiving the code built so far as its
                ' prefix, which a progressive "P" section counts within. For the first section the
                ' prefix is still empty. The fixed text tb_testofisso is offered to every section
                ' but used only by type "X".
                CreaAnalottiDaDoc_CompilaSezione(strDitta, CLN__STD.NTSCStr(dttLotticx.Rows(0).Item("tb_tipocod1")), dtrT, dtrC, CLN__STD.NTSCStr(dttLotticx.Rows(0).Item("tb_testofisso")), strLottoxOut, CLN__STD.NTSCInt(dttLotticx.Rows(0).Item("tb_lencod1")), strLottox)
                ' strLottoxOut starts as the first section, and the later sections are appended to
                ' it in turn.
                strLottoxOut = strLottox
                CreaAnalottiDaDoc_CompilaSezione(strDitta, CLN__STD.NTSCStr(dttLotticx.Rows(0).Item("tb_tipocod2")), dtrT, dtrC, CLN__STD.NTSCStr(dttLotticx.Rows(0).Item("tb_testofisso")), strLottoxOut, CLN__STD.NTSCInt(dttLotticx.Rows(0).Item("tb_lencod2")), strLottox)
                strLottoxOut &= strLottox
                CreaAnalottiDaDoc_CompilaSezione(strDitta, CLN__STD.NTSCStr(dttLotticx.Rows(0).Item("tb_tipocod3")), dtrT, dtrC, CLN__STD.NTSCStr(dttLotticx.Rows(0).Item("tb_testofisso")), strLottoxOut, CLN__STD.NTSCInt(dttLotticx.Rows(0).Item("tb_lencod3")), strLottox)
                strLottoxOut &= strLottox
                CreaAnalottiDaDoc_CompilaSezione(strDitta, CLN__STD.NTSCStr(dttLotticx.Rows(0).Item("tb_tipocod4")), dtrT, dtrC, CLN__STD.NTSCStr(dttLotticx.Rows(0).Item("tb_testofisso")), strLottoxOut, CLN__STD.NTSCInt(dttLotticx.Rows(0).Item("tb_lencod4")), strLottox)
                strLottoxOut &= strLottox
                ' A table whose sections all produce empty text yields no lot.
                If strLottoxOut.Trim = "" Then Return True

                ' The header account supplies the an_stato value stored with the lot; if the
                ' account is not found, it stays empty.
                oCldComm.ValCodiceDb(CLN__STD.NTSCInt(dtrT.Item("et_conto")).ToString, strDitta, "ANAGRA", "N", "", dttLotticx)
                If dttLotticx.Rows.Count > 0 Then
                    strStatoProv = CLN__STD.NTSCStr(dttLotticx.Rows(0).Item("an_stato")).Trim
                End If
                dttLotticx.Clear()
                ' The lProgr obtained from LottoxCreaID is passed together with nTablo, and the
                ' storage call's result becomes this method's result.
                Return oCldComm.CreaAnalottiDaLottoxDoc(strDitta, CLN__STD.NTSCStr(dtrC.Item("ec_codart")), CLN__STD.NTSCDate(dtrT.Item("et_datdoc")).ToShortDateString, strLottoxOut, strDatProd, nTablo, lProgr, strStatoProv)
            Catch ex As Exception
                If CLN__STD.GestErrorCallThrow Then
                    Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError))
                Else
                    ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError)))
                End If
            End Try

        Finally
            ' The shared lookup table is cleared on every exit, including the early returns.
            dttLotticx.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Writes one section of a lot code into strOut, chosen by the type letter. Unknown types leave
    ''' strOut empty and still return True. Only the text types use nSezLen, while the date,
    ''' account, group, subgroup and progressive types have fixed widths.
    ''' </summary>
    Public Overridable Function CreaAnalottiDaDoc_CompilaSezione(strDitta As String, strTipo As String, ByRef dtrT As DataRow, ByRef dtrC As DataRow, strCodFisso As String, strPrefissoTmp As String, nSezLen As Integer, ByRef strOut As String) As Boolean
        Dim dttTemp As New DataTable
        strOut = ""
        Try
            Dim longTemp As Long

            Select Case strTipo

                Case " "
                    strOut = ""
                Case "D"
                    ' D gives the four-digit year, two-digit month and two-digit day, so every D
                    ' section is eight characters; M drops the day and gives six.
                    strOut = CLN__STD.NTSCDate(dtrT.Item("et_datdoc")).ToString("yyyyMMdd")
                Case "M"
                    strOut = CLN__STD.NTSCDate(dtrT.Item("et_datdoc")).ToString("yyyyMM")
                Case "Y"
                    ' Day of year is the days since 1 January of the document's year, plus one.
                    ' The first day gives 001, the 32nd gives 032, and the longest year ends at
                    ' 366.
                    longTemp = DateDiff(DateInterval.Day, CLN__STD.IntSetDate("01/01/" & CLN__STD.NTSCDate(dtrT.Item("et_datdoc")).Year.ToString), CLN__STD.NTSCDate(dtrT.Item("et_datdoc"))) + 1
                    strOut = longTemp.ToString("000")
                Case "F"
                    ' The account is padded to nine digits, for example 123 gives 000000123.
                    strOut = CLN__STD.NTSCInt(dtrT.Item("et_conto")).ToString("000000000")
                Case "N"
                    ' Type N uses the account's an_stato value and stays empty if the account is
                    ' not found.
                    oCldComm.ValCodiceDb(CLN__STD.NTSCInt(dtrT.Item("et_conto")).ToString, strDitta, "ANAGRA", "N", "", dttTemp)
                    If dttTemp.Rows.Count > 0 Then
                        ' Text sections are padded with spaces and cut to exactly nSezLen. For
                        ' example, "AB" with length 4 gives "AB  ". Length 0 gives an empty
                        ' section, and a negative length throws.
                        strOut = CLN__STD.NTSCStr(dttTemp.Rows(0).Item("an_stato")).PadRight(nSezLen).Substring(0, nSezLen)
                    End If
                Case "C"
                    strOut = CLN__STD.NTSCStr(dtrC.Item("ec_codart")).PadRight(nSezLen).Substring(0, nSezLen)
                Case "X"
                    strOut = strCodFisso.PadRight(nSezLen).Substring(0, nSezLen)
                Case "G"
                    oCldComm.ValCodiceDb(CLN__STD.NTSCStr(dtrC.Item("ec_codart")), strDitta, "ARTICO", "S", "", dttTemp)
                    If dttTemp.Rows.Count > 0 Then
                        ' Group and subgroup use fixed minimum widths of 2 and 4 digits and ignore
                        ' nSezLen.
                        strOut = CLN__STD.NTSCInt(dttTemp.Rows(0).Item("ar_gruppo")).ToString("00")
                    End If
                Case "S"
                    oCldComm.ValCodiceDb(CLN__STD.NTSCStr(dtrC.Item("ec_codart")), strDitta, "ARTICO", "S", "", dttTemp)
                    If dttTemp.Rows.Count > 0 Then
                        strOut = CLN__STD.NTSCInt(dttTemp.Rows(0).Item("ar_sotgru")).ToString("0000")
                    End If
                Case "I"
                    oCldComm.ValCodiceDb(CLN__STD.NTSCStr(dtrC.Item("ec_codart")), strDitta, "ARTICO", "S", "", dttTemp)
                    If dttTemp.Rows.Count > 0 Then
                        strOut = CLN__STD.NTSCStr(dttTemp.Rows(0).Item("ar_famprod")).PadRight(nSezLen).Substring(0, nSezLen)
                    End If
                Case "P"
                    ' P asks oCldComm for the next progressive for the code built so far and pads
                    ' it to five digits, for example 7 gives 00007.
                    strOut = oCldComm.CreaAnalottiDaLottoxDoc_GetProgr(strDitta, strPrefissoTmp).ToString("00000")
            End Select
            Return True

        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError)))
            End If
        Finally
            ' dttTemp is cleared on every exit, including after an error.
            dttTemp.Clear()

        End Try
    End Function
End Class
