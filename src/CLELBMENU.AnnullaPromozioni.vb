' Undoes promotion effects on document detail rows and checks how much of a promotion's gift
' quantity is still available. AnnullaPromozioni deletes rows of type S (and type O outside GPV
' mode), then turns the remaining promotional rows back into normal rows by clearing agent codes,
' discounts and commission differences. Along the way it raises remote events carrying a row
' index, so the listener can recompute prices or commissions for that row.
' CaricaPromozioni_ControlloMassimoPerOmaggio compares a promotion's allowed gift quantity with
' the QUANT already stored in a per-type, per-agent table of a shared DataSet, and writes the
' difference back into that table. Both methods send errors through GestError, either rethrowing
' them or raising a remote event, depending on GestErrorCallThrow.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLNfunzioni
Imports SytaVan.CLEbase
Imports System.Data.SqlClient
Imports System.Math
Partial Public Class CLELBMENU
    Inherits CLE__BASN

#Region " Promozioni "

    ''' <summary>
    ''' Returns True while gift quantity is still available. It returns False when the list load
    ''' fails or when a single-article promotion is exhausted, in which case the promo row is
    ''' deleted. It also yields False when an exception is handled without rethrowing, because the
    ''' function then ends without a Return and gives the Boolean default.
    ''' </summary>
    Public Overridable Function CaricaPromozioni_ControlloMassimoPerOmaggio(ByVal strDitta As String, ByVal dtrPromo As DataRow, ByVal strTipo As String, ByVal dsPromoOmaggi As DataSet) As Boolean
        Dim dttArtOmaggioFromLista As New DataTable
        Dim i As Integer, k As Integer

        Try


            ' A blank tb_artomg means the gifts come from the article list tb_lsaromg; otherwise
            ' one fixed article with quantity tb_artqta is used.
            If NTSCStr(dtrPromo.Item("tb_artomg")).Trim = "" Then

                ' Fills dttArtOmaggioFromLista with rows carrying ar_codart and xx_quant; a failed
                ' load stops the check with False.
                If Not oCldComm.CaricaDatiOmaggioDaLista(strDitta, NTSCInt(dtrPromo.Item("tb_lsaromg")), dttArtOmaggioFromLista) Then
                    Return False
                End If

                For k = 0 To dttArtOmaggioFromLista.Rows.Count - 1

                    Dim bTrovatoStessoArt As Boolean = False

                    ' The table name is the type followed by the agent code, e.g. strTipo "C" and
                    ' tb_codrepr 5 give "C5". The table must already exist in dsPromoOmaggi with
                    ' mm_codart and QUANT columns.
                    Dim dttPromoOmaggi As DataTable = dsPromoOmaggi.Tables(strTipo & NTSCInt(dtrPromo.Item("tb_codrepr")))

                    For i = 0 To dttPromoOmaggi.Rows.Count - 1

                        ' Every row whose article matches is updated, not only the first one.
                        If NTSCStr(dttArtOmaggioFromLista.Rows(k).Item("ar_codart")) = NTSCStr(dttPromoOmaggi.Rows(i).Item("mm_codart")) Then
                            bTrovatoStessoArt = True
                            ' The multiplier is tb_nprclie for type C and tb_npromo otherwise.
                            ' Example: xx_quant 2, multiplier 3 and stored QUANT 4 give 6 - 4 = 2,
                            ' while a stored 7 gives -1, which is clamped to 0 below. QUANT is
                            ' overwritten with this difference.
                            dttPromoOmaggi.Rows(i).Item("QUANT") = NTSCDec(dttArtOmaggioFromLista.Rows(k).Item("xx_quant")) * NTSCDec(IIf(strTipo = "C", dtrPromo.Item("tb_nprclie"), dtrPromo.Item("tb_npromo"))) - NTSCDec(dttPromoOmaggi.Rows(i).Item("QUANT"))
                            ' In the list branch a negative result is only clamped; the promotion
                            ' row itself is kept.
                            If NTSCDec(dttPromoOmaggi.Rows(i).Item("QUANT")) < 0 Then
                                dttPromoOmaggi.Rows(i).Item("QUANT") = 0
                            End If
                        End If
                    Next

                    ' An article not yet in the table gets a new row holding the full allowance,
                    ' with nothing subtracted.
                    If Not bTrovatoStessoArt Then
                        dttPromoOmaggi.Rows.Add()
                        dttPromoOmaggi.Rows(dttPromoOmaggi.Rows.Count - 1).Item("mm_codart") = NTSCStr(dttArtOmaggioFromLista.Rows(k).Item("ar_codart"))
                        dttPromoOmaggi.Rows(dttPromoOmaggi.Rows.Count - 1).Item("QUANT") = NTSCDec(dttArtOmaggioFromLista.Rows(k).Item("xx_quant")) * NTSCDec(IIf(strTipo = "C", dtrPromo.Item("tb_nprclie"), dtrPromo.Item("tb_npromo")))
                    End If

                    dttPromoOmaggi = Nothing

                Next k
            Else
                ' The single-article branch reads and writes only row 0.
                Dim dttPromoOmaggi As DataTable = dsPromoOmaggi.Tables(strTipo & NTSCInt(dtrPromo.Item("tb_codrepr")))
                If dttPromoOmaggi.Rows.Count = 0 Then
                    dttPromoOmaggi.Rows.Add()
                    dttPromoOmaggi.Rows(0).Item("mm_codart") = dtrPromo.Item("tb_artomg")
                    dttPromoOmaggi.Rows(0).Item("QUANT") = NTSCDec(dtrPromo.Item("tb_artqta")) * NTSCDec(IIf(strTipo = "C", dtrPromo.Item("tb_nprclie"), dtrPromo.Item("tb_npromo")))
                Else
                    ' Example: tb_artqta 1, multiplier 4 and stored QUANT 4 give 0, which counts
                    ' as exhausted.
                    dttPromoOmaggi.Rows(0).Item("QUANT") = NTSCDec(dtrPromo.Item("tb_artqta")) * NTSCDec(IIf(strTipo = "C", dtrPromo.Item("tb_nprclie"), dtrPromo.Item("tb_npromo"))) - NTSCDec(dttPromoOmaggi.Rows(0).Item("QUANT"))
                    If NTSCDec(dttPromoOmaggi.Rows(0).Item("QUANT")) <= 0 Then
                        ' dtrPromo is deleted from its table so the exhausted promotion is not
                        ' applied, and False reports this to the caller.
                        dtrPromo.Delete()
                        Return False
                    End If
                End If
                dttPromoOmaggi = Nothing
            End If



            Return True

        Catch Err As System.Exception

            ' GestErrorCallThrow decides between rethrowing as NTSException and forwarding the
            ' formatted error to the caller through a remote event.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function


    ''' <summary>
    ''' Undoes promotions on oPromozioni.dttEc in two passes: first it deletes promotion-only rows,
    ''' then it reverts the rows that remain. Returns True when finished, or at once when there is
    ''' no promotion table.
    ''' </summary>
    Public Overridable Function AnnullaPromozioni(ByVal oPromozioni As NTSPromozioni) As Boolean

        Dim intRow As Integer, nRiga As Integer
        Dim strFiltro As String
        Dim j As Integer
        Dim bEcTotFieldPresent As Boolean

        Try

            ' With no promotion table nothing was applied, so there is nothing to undo.
            If oPromozioni.dttPromo Is Nothing Then Return True

            ' The flag column is added on demand so the revert pass can record whether a row was
            ' type M before it becomes type N.
            If Not oPromozioni.dttEc.Columns.Contains("xxo_exomaggiomxn") Then
                oPromozioni.dttEc.Columns.Add("xxo_exomaggiomxn", GetType(String))
            End If


            ' The returned filter is appended right after a closing parenthesis, so it must be
            ' empty or start with a logical operator. It limits both passes to the same set of
            ' rows.
            Dim strFiltroAnnullaEcDaOfferte As String = CalcolaPromozioni_FiltroEvasione_ConsideraDaOfferte(oPromozioni)
            ' In GPV mode only type S rows are deleted; otherwise type O rows are deleted as well.
            Dim dtrRighePromo As DataRow() = oPromozioni.dttEc.Select("(ec_tiporiga = 'S' " & NTSCStr(IIf(oPromozioni.Parametri.bDaGPV, "", " OR ec_tiporiga = 'O'")) & ")" & strFiltroAnnullaEcDaOfferte)
            For j = 0 To dtrRighePromo.Length - 1
                With dtrRighePromo(j)

                    ' In GPV mode each single deletion is wrapped in bNoSalvaRiga events, -1
                    ' before the delete and 0 after it.
                    If oPromozioni.Parametri.bDaGPV Then Me.ThrowRemoteEvent(New NTSEventArgs("bNoSalvaRiga", "-1"))
                    .Delete()
                    If oPromozioni.Parametri.bDaGPV Then Me.ThrowRemoteEvent(New NTSEventArgs("bNoSalvaRiga", "0"))

                End With
            Next

            ' Commits the deletions, so the removed rows leave dttEc.Rows and the row indices
            ' found later by scanning Rows count only the surviving rows. It also marks every
            ' other row as unchanged.
            oPromozioni.dttEc.AcceptChanges()

            ' The second pass takes every row except type O. In GPV mode it is further limited to
            ' rows whose xxo_gift is N, and the header points total is reset.
            strFiltro = "ec_tiporiga <> 'O'"
            If oPromozioni.Parametri.bDaGPV Then
                strFiltro = strFiltro & " AND xxo_gift = 'N'"
                oPromozioni.dttEt.Rows(0).Item("xx_totpunti") = 0
            End If



            ' Rows with a nonzero ec_oqanno take a lighter path; when the column is absent, every
            ' row takes the full revert path.
            bEcTotFieldPresent = oPromozioni.dttEc.Columns.Contains("ec_oqanno")

            'conto le righe con tipo STN,MXN
            dtrRighePromo = oPromozioni.dttEc.Select(strFiltro & strFiltroAnnullaEcDaOfferte)


            For intRow = 0 To dtrRighePromo.Length - 1
                Dim dtr As DataRow = dtrRighePromo(intRow)

                With dtr

                    ' This branch touches only agent codes and commission differences; row type,
                    ' discounts and price stay as they are.
                    If bEcTotFieldPresent AndAlso NTSCInt(dtr.Item("ec_oqanno")) <> 0 Then

                        ' This runs before any code is zeroed below, because the checks read the
                        ' current out codes.
                        If CalcolaPromozioni_PromozioneImmediataPerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr1out"))) _
                         OrElse CalcolaPromozioni_PromozioneImmediataPerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr2out"))) _
                         OrElse CalcolaPromozioni_PromozioneImmediataPerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr3out"))) _
                         OrElse CalcolaPromozioni_PromozioneImmediataPerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr4out"))) _
                         OrElse CalcolaPromozioni_PromozioneImmediataPerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr5out"))) _
                         OrElse CalcolaPromozioni_PromozioneImmediataPerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr6out"))) Then

                            ' The event carries the row's position in dttEc.Rows, found by
                            ' comparing references; Exit For stops at the first match.
                            For nRiga = 0 To oPromozioni.dttEc.Rows.Count - 1
                                If oPromozioni.dttEc.Rows(nRiga) Is dtr Then
                                    Me.ThrowRemoteEvent(New NTSEventArgs("SettaProvvigioni", nRiga.ToString))
                                    Exit For
                                End If
                            Next
                        End If


                        ' Only the agent codes that CalcolaPromozioni_PromozionePerAgente accepts
                        ' are cleared, each of the six in-codes and six out-codes checked on its
                        ' own.
                        If CalcolaPromozioni_PromozionePerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr1"))) Then .Item("ec_codrepr1") = 0
                        If CalcolaPromozioni_PromozionePerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr2"))) Then .Item("ec_codrepr2") = 0
                        If CalcolaPromozioni_PromozionePerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr3"))) Then .Item("ec_codrepr3") = 0
                        If CalcolaPromozioni_PromozionePerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr4"))) Then .Item("ec_codrepr4") = 0
                        If CalcolaPromozioni_PromozionePerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr5"))) Then .Item("ec_codrepr5") = 0
                        If CalcolaPromozioni_PromozionePerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr6"))) Then .Item("ec_codrepr6") = 0

                        If CalcolaPromozioni_PromozionePerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr1out"))) Then .Item("ec_codrepr1out") = 0
                        If CalcolaPromozioni_PromozionePerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr2out"))) Then .Item("ec_codrepr2out") = 0
                        If CalcolaPromozioni_PromozionePerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr3out"))) Then .Item("ec_codrepr3out") = 0
                        If CalcolaPromozioni_PromozionePerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr4out"))) Then .Item("ec_codrepr4out") = 0
                        If CalcolaPromozioni_PromozionePerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr5out"))) Then .Item("ec_codrepr5out") = 0
                        If CalcolaPromozioni_PromozionePerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr6out"))) Then .Item("ec_codrepr6out") = 0

                        ' Percent commission differences are always cleared; the value differences
                        ' are cleared only where those columns exist.
                        .Item("ec_prov1percdiff") = 0
                        .Item("ec_prov2percdiff") = 0

                        If oPromozioni.dttEc.Columns.Contains("ec_prov1valdiff") Then
                            .Item("ec_prov1valdiff") = 0
                            .Item("ec_prov2valdiff") = 0
                        End If


                    Else

                        ' A type M row with ec_stasino S gets a SettaPrezzoSconti event for its
                        ' index. The S/N flag keeps the original M status, since the type is
                        ' overwritten below.
                        If NTSCStr(.Item("ec_tiporiga")) = "M" Then
                            If NTSCStr(.Item("ec_stasino")) = "S" Then
                                For nRiga = 0 To oPromozioni.dttEc.Rows.Count - 1
                                    If oPromozioni.dttEc.Rows(nRiga) Is dtr Then
                                        Me.ThrowRemoteEvent(New NTSEventArgs("SettaPrezzoSconti", nRiga.ToString))
                                        Exit For
                                    End If
                                Next
                            End If
                            .Item("xxo_exomaggiomxn") = "S"

                        Else
                            .Item("xxo_exomaggiomxn") = "N"
                        End If

                        ' Every row not already of type N gets ec_stasino S.
                        If Not NTSCStr(.Item("ec_tiporiga")) = "N" Then .Item("ec_stasino") = "S"

                        ' Same immediate-agent check as in the other branch, done while the out
                        ' codes still hold their values.
                        If CalcolaPromozioni_PromozioneImmediataPerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr1out"))) _
                         OrElse CalcolaPromozioni_PromozioneImmediataPerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr2out"))) _
                         OrElse CalcolaPromozioni_PromozioneImmediataPerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr3out"))) _
                         OrElse CalcolaPromozioni_PromozioneImmediataPerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr4out"))) _
                         OrElse CalcolaPromozioni_PromozioneImmediataPerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr5out"))) _
                         OrElse CalcolaPromozioni_PromozioneImmediataPerAgente(oPromozioni.Parametri.strDitta, NTSCInt(.Item("ec_codrepr6out"))) Then

                            For nRiga = 0 To oPromozioni.dttEc.Rows.Count - 1
                                If oPromozioni.dttEc.Rows(nRiga) Is dtr Then
                                    Me.ThrowRemoteEvent(New NTSEventArgs("SettaProvvigioni", nRiga.ToString))
                                    Exit For
                                End If
                            Next
                        End If

                        ' Unlike the ec_oqanno branch, all twelve agent codes are cleared, with no
                        ' per-agent check.
                        .Item("ec_codrepr1") = 0
                        .Item("ec_codrepr2") = 0
                        .Item("ec_codrepr3") = 0
                        .Item("ec_codrepr4") = 0
                        .Item("ec_codrepr5") = 0
                        .Item("ec_codrepr6") = 0

                        .Item("ec_codrepr1out") = 0
                        .Item("ec_codrepr2out") = 0
                        .Item("ec_codrepr3out") = 0
                        .Item("ec_codrepr4out") = 0
                        .Item("ec_codrepr5out") = 0
                        .Item("ec_codrepr6out") = 0

                        ' Fisso il codice iva nel caso di omaggio interno con codiva fisso da configurazione di magazzino
                        If NTSCStr(.Item("ec_tiporiga")) = "M" AndAlso oPromozioni.Parametri.lCodivaOmaggi = NTSCInt(.Item("ec_codiva")) Then
                            ' This must run before the type switch to N, since it tests for M. If
                            ' the header et_codese is 0, the article's own ar_codiva is loaded
                            ' from ARTICO and row 0 of the result is used; otherwise et_codese
                            ' becomes the VAT code.
                            If NTSCInt(oPromozioni.dttEt.Rows(0).Item("et_codese")) = 0 Then
                                Dim dttArt As New DataTable
                                oCldComm.ValCodiceDb(NTSCStr(.Item("ec_codart")), NTSCStr(.Item("codditt")), "ARTICO", "S", "", dttArt, "", "", "")
                                .Item("ec_codiva") = dttArt.Rows(0).Item("ar_codiva")
                            Else
                                .Item("ec_codiva") = oPromozioni.dttEt.Rows(0).Item("et_codese")
                            End If
                        End If

                        ' These fields are assigned only when they differ from the target value,
                        ' so rows that already hold it are not written.
                        If Not NTSCStr(.Item("ec_tiporiga")) = "N" Then .Item("ec_tiporiga") = "N"
                        If Not NTSCInt(.Item("xxo_listpromo")) = 0 Then .Item("xxo_listpromo") = 0
                        If Not NTSCDec(.Item("ec_scontp")) = Decimal.Zero Then .Item("ec_scontp") = 0

                        ' The percent discount difference is always reset; the value difference
                        ' only where its column exists.
                        .Item("ec_scpercdiff") = 0

                        If oPromozioni.dttEc.Columns.Contains("ec_scvaldiff") Then
                            .Item("ec_scvaldiff") = 0
                        End If

                        ' When the document comes from an offer, the commission differences are
                        ' kept.
                        If Not (oPromozioni.Parametri.bDaOfferta) Then
                            .Item("ec_prov1percdiff") = 0
                            .Item("ec_prov2percdiff") = 0
                            If oPromozioni.dttEc.Columns.Contains("ec_prov1valdiff") Then
                                .Item("ec_prov1valdiff") = 0
                                .Item("ec_prov2valdiff") = 0
                            End If
                        End If

                    End If

                End With
            Next intRow

            '.... resetto il colore della griglia delle promozioni
            CalcolaPromozioni_ColoreGrigliaPromozioni(oPromozioni)

            Return True

        Catch Err As System.Exception

            ' Same error routing as above; when the error is not rethrown, the function returns
            ' the default False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function


#End Region

End Class
