' Adds helper queries to the menu business class: lot lookup for stock unloading,
' access-configuration checks, series checks for disconnected shop installations and EAN-128
' barcode parsing. Most data comes from oCldComm and is then filtered in memory on DataTables.
' Every method shares one error pattern: GestError formats the exception, which is rethrown as
' NTSException when GestErrorCallThrow is true and otherwise raised as a remote event, after which
' a Boolean function falls through to its default False. AccconfGetBlocchi produces the table that
' AccconfCheck filters, and strTipoDisconnesso caches installation data across series checks.
Imports SytaVan.CLN__STD

Partial Public Class CLELBMENU
    Inherits CLE__BASN

#Region "Dichiarazione varibili"

#End Region

    ''' <summary>
    ''' Returns in dttOut the lots usable for unloading strCodart/lFase on the document date. When
    ''' the data layer finds nothing it still returns True, so callers must inspect dttOut rather
    ''' than the result. Lots are dropped by date, then reduced by quantities already taken in the
    ''' document body, then (mode "U") by required quantity.
    ''' </summary>
    Public Overridable Function ScaricaLottox_CercaLotti(ByVal strDitta As String, ByVal strCodart As String, ByVal lFase As Integer, _
                ByVal lConto As Integer, ByVal strTipscarlotx As String, ByVal strDatdoc As String, _
                ByVal nCodmaga As Integer, ByVal dQta As Decimal, ByVal strTipork As String, ByVal nTipobf As Integer, ByVal nCodcaum As Integer, _
                ByRef dttMMcorpo As DataTable, ByRef dttOut As DataTable) As Boolean

#Region "Dichiarazione variabili"
        Dim drwLotto() As DataRow = Nothing
        Dim drwLottox As DataRow
        Dim drwMMcorpo As DataRow
#End Region

        Try
            If oCldComm.ScaricaLottox_CercaLotti(strDitta, strCodart, lFase, strTipscarlotx, strDatdoc, nCodmaga, dttOut) = False Then Return True

            ' Comparisons are strict, so a lot expiring exactly on the document date, or loaded on
            ' it, is kept.
            For Each drwLottox In dttOut.Select("alo_dtscad < " & CDataSQL(strDatdoc) & " OR alo_dtcarbus > " & CDataSQL(strDatdoc))
                drwLottox.Delete()
            Next

            ' Deleted rows are only marked until AcceptChanges; committing removes them so later
            ' Select calls and Rows.Count ignore them.
            dttOut.AcceptChanges()

            If Not dttMMcorpo Is Nothing Then
                ' Only body rows of the same article and phase with a nonzero lot and quantity
                ' consume existence.
                For Each drwMMcorpo In dttMMcorpo.Select("ec_codart = " & CStrSQL(strCodart) & " AND ec_fase = " & lFase & " AND ec_lotto <> 0 AND ec_quant <> 0")
                    drwLotto = dttOut.Select("alo_lotto = " & NTSCInt(drwMMcorpo("ec_lotto")).ToString)
                    If drwLotto.Length > 0 Then
                        ' Existence already allocated in this document is subtracted, e.g. a lot
                        ' with 10 and two body rows of 4 and 6 ends at 0 and is removed.
                        drwLotto(0)("lp_esist") = NTSCDec(drwLotto(0)("lp_esist")) - NTSCDec(drwMMcorpo("ec_quant"))
                        If NTSCDec(drwLotto(0)("lp_esist")) <= 0 Then drwLotto(0).Delete()
                        ' Committing after each body row keeps the table free of pending deletions
                        ' before the next lookup.
                        dttOut.AcceptChanges()
                    End If
                Next
            End If

            ' In mode "U" one lot must cover the whole quantity: with dQta 5, lots holding 3 and 8
            ' leave only the lot with 8.
            If strTipscarlotx = "U" Then
                For Each drwLottox In dttOut.Select("lp_esist < " & CDblSQL(dQta))
                    drwLottox.Delete()
                Next
                dttOut.AcceptChanges()

                If dttOut.Rows.Count = 0 Then
                    ' Only a warning is raised; the method still returns True with an empty table.
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130440194927424898, "Attenzione!" & vbCrLf & "Non è stato attribuito nessun numero di lotto.")))
                End If
            End If

            Return True

        Catch Err As Exception
            ' With rethrow disabled the event is raised and the function returns False by default.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me))
            Call ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me)))
        End Try
    End Function

    ''' <summary>
    ''' Runs four setup steps in a fixed order; an exception in one skips the remaining ones.
    ''' </summary>
    Public Overridable Sub ConfigurazioneTabelleEssenziali()
        Try
            Call InizializzaContatti()

            Call TrasferisciConfigurazionePosta()
            Call GeneraLeadFittizio()
            Call AttivaModuliFriendly()

        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me))
            Call ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me)))
        End Try
    End Sub

#Region "Accconf"

    ''' <summary>
    ''' dttOut is always replaced first, so callers receive a non-null empty table even when access
    ''' configuration is disabled and True is returned without a query.
    ''' </summary>
    Public Overridable Function AccconfGetBlocchi(ByVal strDitta As String, ByVal strTipork As String, ByRef dttOut As DataTable) As Boolean
        Try
            dttOut = New DataTable
            If oApp.oGvar.bGestAccconf = False Then Return True
            Return oCldComm.AccconfGetBlocchi(strDitta, strTipork, dttOut, Nothing)
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me))
            Call ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me)))
        End Try
    End Function

    ''' <summary>
    ''' Returns True when access configuration is disabled and False when it is enabled but
    ''' dttAccconf has no rows. Otherwise builds a filter where the caller's 0 or "*" means no
    ''' constraint and rows holding 0, '0' or '*' act as generic entries, e.g. "VIS", tipork "A",
    ''' magazine 2 gives ac_vis = 'S' AND (ac_tipork = 'A' OR ac_tipork = '0') AND (ac_magaz = 0 OR
    ''' ac_magaz = 2).
    ''' </summary>
    Public Overridable Function AccconfCheck(ByRef dttAccconf As DataTable, ByVal strTipoCheck As String, ByVal strDitta As String, ByVal strTipork As String, ByVal strSerie As String, ByVal nTipobf As Integer, ByVal nMagaz As Integer, ByVal nMmcausale As Integer, ByVal nCgcausale As Integer) As Boolean

#Region "Dichiarazione variabili"
        Dim strFiltro As String = ""

#End Region

        Try
            If oApp.oGvar.bGestAccconf = False Then Return True
            If dttAccconf.Rows.Count = 0 Then Return False

            ' MOD and CANC also require visibility, so a row allowing edit but not view grants
            ' nothing.
            Select Case strTipoCheck
                Case Is = "INS"
                    strFiltro = "ac_ins = 'S'"
                Case Is = "VIS"
                    strFiltro = "ac_vis = 'S'"
                Case Is = "MOD"
                    strFiltro = "ac_vis = 'S' AND ac_mod = 'S'"
                Case Is = "CANC"
                    strFiltro = "ac_vis = 'S' AND ac_canc = 'S'"
            End Select

            ' Type "1" matches only rows with exactly that type, never the generic '0' rows.
            If strTipork = "1" Then 'Tipork solo = 1
                strFiltro = strFiltro & " AND ac_tipork = " & CStrSQL(strTipork)
            Else
                strFiltro = strFiltro & " AND (ac_tipork = " & CStrSQL(strTipork) & " OR ac_tipork = '0')"
            End If

            If strSerie <> "*" Then
                strFiltro = strFiltro & " AND (ac_serie = '*' OR ac_serie = " & CStrSQL(strSerie) & ")"
            End If

            If nTipobf <> 0 Then
                strFiltro = strFiltro & " AND (ac_tipobf = 0 OR ac_tipobf = " & nTipobf & ")"
            End If

            If nMmcausale <> 0 Then
                strFiltro = strFiltro & " AND (ac_mmcausale = 0 OR ac_mmcausale = " & nMmcausale & ")"
            End If

            If nMagaz <> 0 Then
                strFiltro = strFiltro & " AND (ac_magaz = 0 OR ac_magaz = " & nMagaz & ")"
            End If

            If nCgcausale <> 0 Then
                strFiltro = strFiltro & " AND (ac_cgcausale = 0 OR ac_cgcausale = " & nCgcausale & ")"
            End If

            ' Only the match count is used, so the sort order does not change the result.
            If dttAccconf.Select(strFiltro, "ac_opnome DESC, ac_ruolo DESC").Length = 0 Then
                Return False
            Else
                Return True
            End If

        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me))
            Call ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me)))
        End Try
    End Function

#End Region

#Region "Discovery"
    ''' <summary>
    ''' The installation type is read from REOFFLINE on the first call only and cached in
    ''' strTipoDisconnesso together with the shop code; an empty string means not yet read, and a
    ''' table without rows caches "N". "N" and unknown types allow every series.
    ''' </summary>
    Public Overridable Function GPVDiscCheckSerieAbilitata(ByVal strDitta As String, ByVal strSerie As String) As Boolean

#Region "Dichiarazione variabili"
        Dim dstReoffline As DataSet
#End Region

        Try
            If strTipoDisconnesso = "" Then
                dstReoffline = Nothing
                oCldComm.LeggiTabellaSemplice(strDitta, "REOFFLINE", dstReoffline)
                ' The statement after the colon belongs to the Else branch, so the shop code is
                ' set only when a row exists.
                If dstReoffline.Tables("REOFFLINE").Rows.Count = 0 Then strTipoDisconnesso = "N" Else strTipoDisconnesso = NTSCStr(dstReoffline.Tables("REOFFLINE").Rows(0).Item("ro_tipoinst")) : lNegozioDisconnesso = NTSCInt(dstReoffline.Tables("REOFFLINE").Rows(0).Item("ro_codstab"))
            End If

            Select Case strTipoDisconnesso
                Case Is = "N"
                    Return True
                Case Is = "S"
                    Return oCldComm.GPVSerieAmmessaServer(strDitta, strSerie)
                Case Is = "C"
                    Return oCldComm.GPVSerieAmmessaNegozio(strDitta, strSerie, lNegozioDisconnesso)
                Case Else
                    Return True
            End Select
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me))
            Call ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me)))
        End Try
    End Function

    ''' <summary>
    ''' Unlike GPVDiscCheckSerieAbilitata, this reads REOFFLINE on every call, uses the shop passed
    ''' in, and first requires GPVCheckNegozioDisconnesso to accept that shop before checking the
    ''' series.
    ''' </summary>
    Public Overridable Function GPVDiscCheckSerieAbilitataSulNegozio(ByVal strDitta As String, ByVal strSerie As String, ByVal lNegozio As Integer) As Boolean

#Region "Dichiarazione variabili"
        Dim dstReoffline As DataSet
        Dim strTipoDisconnessoNegozio As String = ""
#End Region

        Try
            dstReoffline = Nothing
            oCldComm.LeggiTabellaSemplice(strDitta, "REOFFLINE", dstReoffline)
            If dstReoffline.Tables("REOFFLINE").Rows.Count = 0 Then strTipoDisconnessoNegozio = "N" Else strTipoDisconnessoNegozio = NTSCStr(dstReoffline.Tables("REOFFLINE").Rows(0).Item("ro_tipoinst"))

            If strTipoDisconnessoNegozio = "N" Then Return True

            If oCldComm.GPVCheckNegozioDisconnesso(strDitta, lNegozio, strTipoDisconnessoNegozio) = False Then Return False

            Select Case strTipoDisconnessoNegozio
                Case Is = "S"
                    Return oCldComm.GPVSerieAmmessaServer(strDitta, strSerie)
                Case Is = "C"
                    Return oCldComm.GPVSerieAmmessaNegozio(strDitta, strSerie, lNegozio)
                Case Else
                    Return True
            End Select
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me))
            Call ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me)))
        End Try
    End Function

#End Region

#Region "GUTRASCODIFICABARCODE"

    ''' <summary>
    ''' strBarcodeEAN128 is the decoded text that is parsed; strCodiceBarcodeEAN128 is the raw
    ''' capture with key names and § separators. dttOut receives tipo/valore pairs: six article rows
    ''' first, then one pair per marker found. False is returned when the raw capture is empty, the
    ''' article is not found or the final checks fail.
    ''' </summary>
    Public Overridable Function TrascodificaBarcodeEan128(ByVal strDitta As String, ByVal strChiamante As String, ByVal strBarcodeEAN128 As String, ByVal strCodiceBarcodeEAN128 As String, ByRef dttOut As DataTable) As Boolean
        Dim i As Integer = 0
        Dim n As Integer = 0
        Dim strMarcatore As String
        Dim strDato As String
        Dim lPosMarcat As Integer = 0
        Dim lPosDato As Integer = 0
        Dim lPosProxMarcat As Integer = 0

        Try
            dttOut = New DataTable
            dttOut.Columns.Add("tipo", GetType(String))
            dttOut.Columns.Add("valore", GetType(String))
            dttOut.AcceptChanges()

            ' An early False leaves dttOut with its two columns but no rows.
            If strCodiceBarcodeEAN128 = "" Then Return False

            If TrascodificaBarcodeEan128_IdentificaBarcode(strDitta, strChiamante, strBarcodeEAN128, dttOut) = False Then Return False

            ' Leggo quali sono i marcatori che delimitano i blocchi di informazione
            If strMarcatoreEan128 Is Nothing Then strMarcatoreEan128 = oCldComm.GetSettingBus("OPZIONI", ".", ".", "FineMarcatoreEan128", "", ".", "").ToUpper

            ' Tolgo gli identificatori dei tasti
            strCodiceBarcodeEAN128 = strCodiceBarcodeEAN128.
                Replace("ControlKey§", "").
                Replace("ShiftKey§", "").
                Replace("AltKey§", "").
                Replace("Return§", "").
                Replace("Right§", "").
                Replace("Left§", "").
                Replace("Up§", "").
                Replace("Down§", "")

            ' Decodifico. Leggo fino a che c'è il simbolo più o meno finisce la decodifica.
            Dim arrBarcode As String() = strCodiceBarcodeEAN128.Split("§".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

            ' Trovo un marcatore
            ' leggo i dati
            ' leggo il marcatore successivo che diventa marcatore cui mi riferisco

            i = 0
            ' Each pass treats i as the start of a marker; the marker spans i to lPosMarcat and
            ' its data spans lPosMarcat to lPosProxMarcat, e.g. positions 16, 18 and 24 give a
            ' 2-character marker and 6 characters of data. The bound Length - 1 leaves a lone
            ' final character unparsed.
            Do While i < strBarcodeEAN128.Length - 1

                TrascodificaBarcodeEan128_IdentificaTipoMarcatore(strBarcodeEAN128, arrBarcode, i, lPosMarcat, lPosProxMarcat, n)

                ' Se arrivo Come posizione dopo del marcatore successivo (se lo trovo) al barcode completo, esco!
                If lPosProxMarcat > strBarcodeEAN128.Length Then Exit Do

                ' Verifico se le lunghezze stanno nel barcode
                If lPosProxMarcat - lPosMarcat < 0 OrElse lPosMarcat - i < 0 Then Exit Do

                ' The two preceding checks guarantee non-negative lengths for both Substring
                ' calls.
                strMarcatore = strBarcodeEAN128.Substring(i, lPosMarcat - i).Trim
                strDato = strBarcodeEAN128.Substring(lPosMarcat, lPosProxMarcat - lPosMarcat).Trim

                TrascodificaBarcodeEan128_AssociaDato(strMarcatore, strDato, dttOut)

                ' The next pass starts at the following marker.
                i = lPosProxMarcat

                ' Salta eventuali marcatori multipli (es.: $$/3$$$)
                While i < strBarcodeEAN128.Length AndAlso Not IsNumeric(strBarcodeEAN128(i))
                    ' Non-digit characters are skipped so the next marker begins at a digit;
                    ' reaching the end also ends the outer loop.
                    i += 1
                End While
            Loop

            ' Tutta la parte logica che serve per controllare i dati estratti ed incasinare ulteriormente il lavoro del gestionale si trova qua sotto.
            If TrascodificaBarcodeEan128_ControlliFinaliDati(dttOut) = False Then Return False

            ' Commits the rows added by the identification step and by the marker associations.
            dttOut.AcceptChanges()

            Return True

        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me))
            Call ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me)))
        End Try
    End Function

    ' Identifica codice articolo, unità di misura, colli, quantità e tagliuola dato il barcode
    Public Overridable Function TrascodificaBarcodeEan128_IdentificaBarcode(ByVal strDitta As String, ByVal strChiamante As String, ByVal strBarcodeEAN128 As String, ByVal dttOut As DataTable) As Boolean
        Dim strUnitaMisura As String = ""
        Dim dColli As Decimal
        Dim dQuantita As Decimal
        Dim dstCodart As DataSet = Nothing
        Dim strtmp As String

        Dim strBarcodeContenuto As String

        Try
            ' At least 16 characters are needed for the 2-character prefix plus the 14-character
            ' GTIN at positions 2 to 15; any other prefix leaves dstCodart Nothing and the method
            ' returns False.
            If strBarcodeEAN128.Length >= 16 Then
                strtmp = strBarcodeEAN128.Substring(0, 2)
                If strtmp = "01" OrElse strtmp = "02" Then
                    strBarcodeContenuto = strBarcodeEAN128.Substring(2, 14) ' GTIN

                    oCldComm.TrovaCodartDaBarcode(strChiamante, strBarcodeContenuto, strDitta, strUnitaMisura, dQuantita, dColli, 0, "", dstCodart)

                    ' Without a direct match, leading zeros and the last digit are replaced by %
                    ' for a pattern search, e.g. 00123456789012 becomes %12345678901% and
                    ' 91234567890123 becomes %123456789012%; other first digits give False.
                    If dstCodart.Tables("BARCODE").Rows.Count = 0 Then
                        If strBarcodeContenuto.StartsWith("00") Then
                            strBarcodeContenuto = "%" & strBarcodeContenuto.Substring(2)
                        ElseIf strBarcodeContenuto.StartsWith("0") OrElse strBarcodeContenuto.StartsWith("9") Then
                            strBarcodeContenuto = "%" & strBarcodeContenuto.Substring(1)
                        Else
                            Return False
                        End If

                        strBarcodeContenuto = strBarcodeContenuto.Remove(strBarcodeContenuto.Length - 1) & "%"

                        oCldComm.TrovaBarcodeEAN14(strDitta, strBarcodeContenuto, dstCodart)

                        ' A pattern match counts as one pack of one unit with the unit of measure
                        ' of the barcode row; with no match 336 returns False.
                        If dstCodart.Tables("BARCODE").Rows.Count > 0 Then
                            strUnitaMisura = NTSCStr(dstCodart.Tables("BARCODE").Rows(0).Item("bc_unmis"))
                            dColli = 1
                            dQuantita = 1
                        End If

                    ElseIf NTSCStr(dstCodart.Tables("BARCODE").Rows(0).Item("bc_tipo")) = "U" Then
                        ' Barcode di tipo UNICO
                        dColli = 1
                        ' Type "U" means one pack holding the barcode row's quantity; other types
                        ' keep the values from TrovaCodartDaBarcode.
                        dQuantita = NTSCDec(dstCodart.Tables("BARCODE").Rows(0).Item("bc_quant"))
                    End If
                End If
            End If

            If dstCodart Is Nothing OrElse dstCodart.Tables("BARCODE").Rows.Count = 0 Then Return False

            ' These six rows are always added in this order, before any marker pairs, and the
            ' numbers are stored as strings in the valore column.
            dttOut.Rows.Add(New Object() {"Articolo", dstCodart.Tables("BARCODE").Rows(0).Item("bc_codart")})
            dttOut.Rows.Add(New Object() {"Fase", dstCodart.Tables("BARCODE").Rows(0).Item("bc_fase")})
            dttOut.Rows.Add(New Object() {"UnitaMisura", strUnitaMisura})
            dttOut.Rows.Add(New Object() {"Colli", dColli})
            dttOut.Rows.Add(New Object() {"Quantita", dQuantita})
            dttOut.Rows.Add(New Object() {"Taglia", dstCodart.Tables("BARCODE").Rows(0).Item("bc_tagl")})

            Return True

        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me))
            Call ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me)))
        End Try
    End Function
#End Region

End Class
