' Looks up commercial conditions (price, discounts, agent commissions) and reads stock,
' unit-of-measure and article data, mostly by delegating to the oCldComm object and wrapping
' failures in NTSException through GestError. CercaCondCommerciali is the main flow: it normalises
' quantity and unit, then finds the price, then the discounts, then the commissions, and it writes
' each step's results back into the Input block so the later steps can read them. The bUsaVecchia*
' flags choose, per step, between the long positional calls of this class and object-based calls
' on oCldComm. LeggiDisponibilita lets a custom function take over before the standard lookup
' runs.
Option Strict Off
Option Explicit On

Imports System.Reflection

Partial Public Class CLELBMENU
    Inherits CLE__BASN

#Region " Funzioni CondizioniCommerciali "

    ''' <summary>
    ''' Works in place on oCondCommerciali: reads Input, fills OutputPrezzo, OutputSconti and
    ''' OutputProvvAgente1/2, and copies the price and discounts back into Input. Price, discounts
    ''' and commissions each run only when their bCalcola* flag is set, and always in that order.
    ''' Commissions use Input.dPrezzo and Input.dSconto1..6, so with price or discount calculation
    ''' switched off they use whatever the caller already put there. Returns False when an oCldComm
    ''' step returns False.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali(ByVal oCondCommerciali As NTSCondCommerciali) As Boolean
        Try

            With oCondCommerciali
                ' A zero quantity falls back to the number of packages, e.g. dQuant 0 and dColli 5
                ' give dQuant 5. This value is the quantity passed to the price, discount and
                ' commission lookups.
                If .Input.dQuant = 0 Then .Input.dQuant = .Input.dColli

                ' An empty or blank unit falls back to strUmp, so the lookups below never receive
                ' a blank strUnmis.
                If .Input.strUnmis.Trim = "" Then
                    .Input.strUnmis = .Input.strUmp
                End If

                ' The legacy path calls this class's positional methods and fills OutputPrezzo
                ' field by field; the other path hands the whole object to oCldComm.
                If .bCalcolaPrezzo Then
                    If bUsaVecchiaCercaPrezzo Then
                        ' A non-blank article filter switches to a multi-article search whose only
                        ' result is the dttListini table. OutputPrezzo.dPrezzo is not passed here,
                        ' so the Input.dPrezzo set below comes from whatever OutputPrezzo.dPrezzo
                        ' already holds.
                        If .Input.strWhereArtico.Trim <> "" Then
                            CercaPrezzoMultiArti(.Input.strDitta, .Input.nCodlavo, .Input.lConto, .Input.nListino, _
                                                 .Input.strUnmis, .Input.strTipoval, .Input.bConspromo, .Input.nCodpromo, _
                                                 .Input.lLotto, .Input.dtDatdoc, .Input.nCodvalu, .Input.dQuant, _
                                                 .Input.bNoPrelist, .Input.lListaSel, .Input.strWhereArtico, .OutputPrezzo.dttListini)
                        Else
                            ' The output price-list code is seeded from the input before the call
                            ' that receives it.
                            .OutputPrezzo.strCodCas = .Input.strCodCas

                            If .Input.bConsideraPrezziUnmis Then
                                ' Per-unit prices: the first search uses the document unit
                                ' strUnmis with the package count dColli as quantity.
                                If .Input.bPrezziPerUnmis Then
                                    CercaPrezzo(.Input.strDitta, .Input.strCodart, .Input.nCodlavo, .Input.lConto, .Input.nListino, _
                                                .Input.strUnmis, .Input.nFase, .Input.strTipoval, .Input.bConspromo, .Input.nCodpromo, _
                                                .Input.lLotto, .Input.dtDatdoc, .Input.nCodvalu, .Input.dColli, .OutputPrezzo.dPrezzo, _
                                                .OutputPrezzo.dPrelist, .OutputPrezzo.nCodpromo, .OutputPrezzo.lProgr, .OutputPrezzo.strPrzNet, _
                                                .OutputPrezzo.strTipo, .OutputPrezzo.nPerqta, _
                                                .OutputPrezzo.dDaQuant, .OutputPrezzo.dAquant, .OutputPrezzo.dPerqta, .OutputPrezzo.strUnmis, _
                                                .OutputPrezzo.strTipoval, .OutputPrezzo.strCodCas, .OutputPrezzo.strErr, .OutputPrezzo.dtDatAgg, _
                                                .OutputPrezzo.dtAData, .Input.bNoPrelist)

                                    ' With no price in the document unit, a second search uses
                                    ' strUmp and dQuant. bDoppiaRicerca records this so the result
                                    ' is converted back to the document unit further down.
                                    If .OutputPrezzo.dPrezzo = 0 Then
                                        CercaPrezzo(.Input.strDitta, .Input.strCodart, .Input.nCodlavo, .Input.lConto, .Input.nListino, _
                                                    .Input.strUmp, .Input.nFase, .Input.strTipoval, .Input.bConspromo, .Input.nCodpromo, _
                                                    .Input.lLotto, .Input.dtDatdoc, .Input.nCodvalu, .Input.dQuant, .OutputPrezzo.dPrezzo, _
                                                    .OutputPrezzo.dPrelist, .OutputPrezzo.nCodpromo, .OutputPrezzo.lProgr, .OutputPrezzo.strPrzNet, _
                                                    .OutputPrezzo.strTipo, .OutputPrezzo.nPerqta, _
                                                    .OutputPrezzo.dDaQuant, .OutputPrezzo.dAquant, .OutputPrezzo.dPerqta, .OutputPrezzo.strUnmis, _
                                                    .OutputPrezzo.strTipoval, .OutputPrezzo.strCodCas, .OutputPrezzo.strErr, .OutputPrezzo.dtDatAgg, _
                                                    .OutputPrezzo.dtAData, .Input.bNoPrelist)
                                        .OutputPrezzo.bDoppiaRicerca = True
                                    End If
                                Else
                                    ' Unit prices are considered but not per unit: the unit passed
                                    ' is strUmp only when bGestionePrezzi is set, and an empty
                                    ' string otherwise.
                                    CercaPrezzo(.Input.strDitta, .Input.strCodart, .Input.nCodlavo, .Input.lConto, .Input.nListino, _
                                                NTSCStr(IIf(.Input.bGestionePrezzi, .Input.strUmp, "")), .Input.nFase, .Input.strTipoval, .Input.bConspromo, .Input.nCodpromo, _
                                                .Input.lLotto, .Input.dtDatdoc, .Input.nCodvalu, .Input.dQuant, .OutputPrezzo.dPrezzo, _
                                                .OutputPrezzo.dPrelist, .OutputPrezzo.nCodpromo, .OutputPrezzo.lProgr, .OutputPrezzo.strPrzNet, _
                                                .OutputPrezzo.strTipo, .OutputPrezzo.nPerqta, _
                                                .OutputPrezzo.dDaQuant, .OutputPrezzo.dAquant, .OutputPrezzo.dPerqta, .OutputPrezzo.strUnmis, _
                                                .OutputPrezzo.strTipoval, .OutputPrezzo.strCodCas, .OutputPrezzo.strErr, .OutputPrezzo.dtDatAgg, _
                                                .OutputPrezzo.dtAData, .Input.bNoPrelist)

                                End If
                            Else
                                ' Unit-specific prices are ignored, so a single search runs with
                                ' the (possibly defaulted) strUnmis and dQuant.
                                CercaPrezzo(.Input.strDitta, .Input.strCodart, .Input.nCodlavo, .Input.lConto, .Input.nListino, _
                                            .Input.strUnmis, .Input.nFase, .Input.strTipoval, .Input.bConspromo, .Input.nCodpromo, _
                                            .Input.lLotto, .Input.dtDatdoc, .Input.nCodvalu, .Input.dQuant, .OutputPrezzo.dPrezzo, _
                                            .OutputPrezzo.dPrelist, .OutputPrezzo.nCodpromo, .OutputPrezzo.lProgr, .OutputPrezzo.strPrzNet, _
                                            .OutputPrezzo.strTipo, .OutputPrezzo.nPerqta, _
                                            .OutputPrezzo.dDaQuant, .OutputPrezzo.dAquant, .OutputPrezzo.dPerqta, .OutputPrezzo.strUnmis, _
                                            .OutputPrezzo.strTipoval, .OutputPrezzo.strCodCas, .OutputPrezzo.strErr, .OutputPrezzo.dtDatAgg, _
                                            .OutputPrezzo.dtAData, .Input.bNoPrelist)
                            End If
                        End If
                    Else
                        ' New path: the whole object goes to oCldComm, and a False result stops
                        ' the method before discounts and commissions are calculated.
                        If Not oCldComm.CercaCondCommerciali_CercaPrezzo(oCondCommerciali) Then
                            Return False
                        End If
                    End If

                    ' After a second search, the prices found for strUmp are converted to
                    ' strUnmis. A zero price is skipped. The list price is converted with currency
                    ' code 0 and the final price with the document currency nCodvalu.
                    If .OutputPrezzo.bDoppiaRicerca Then
                        If .OutputPrezzo.dPrelist <> 0 Then
                            ConvertiPrezzoperUM(.Input.strDitta, .Input.strCodart, .Input.strUnmis, .OutputPrezzo.dPrelist, 0)
                        End If

                        If .OutputPrezzo.dPrezzo <> 0 Then
                            ConvertiPrezzoperUM(.Input.strDitta, .Input.strCodart, .Input.strUnmis, .OutputPrezzo.dPrezzo, .Input.nCodvalu)
                        End If
                    End If

                    ' Net-price indicator copied into Input because the legacy discount call below
                    ' reads it from Input.strPrzNet.
                    .Input.strPrzNet = .OutputPrezzo.strPrzNet

                    ' A zero divisor is treated as 1 so the division cannot fail. For example, a
                    ' price of 120 with divisor 100 gives 1.2; with divisor 0 it stays 120.
                    If .Input.dDivisorePrezzo = 0 Then .Input.dDivisorePrezzo = 1
                    .Input.dPrezzo = .OutputPrezzo.dPrezzo / .Input.dDivisorePrezzo
                End If

                If .bCalcolaSconti Then
                    If bUsaVecchiaCercaSconti Then
                        ' Legacy discount search; also receives the price list Input.nListino and
                        ' writes up to six discounts plus their validity dates, quantity range and
                        ' unit into OutputSconti.
                        CercaSconti(.Input.strDitta, .Input.strCodart, .Input.lConto, .Input.nClscar, .Input.nClscan, _
                                    .Input.strTipoval, .Input.bConspromo, .Input.nCodpromo, .Input.dtDatdoc, .Input.dQuant, .OutputSconti.dSconto1, _
                                    .OutputSconti.dSconto2, .OutputSconti.dSconto3, .OutputSconti.dSconto4, .OutputSconti.dSconto5, .OutputSconti.dSconto6, _
                                    .OutputSconti.nPromo, .Input.strPrzNet, .OutputSconti.dtDaData, .OutputSconti.dtAData, .OutputSconti.nPerqta, _
                                    .OutputSconti.dDaQuant, .OutputSconti.dAquant, .OutputSconti.strUnmis, .OutputSconti.strTipoval, .Input.nListino)
                    Else
                        ' Object-based discount search; a False result stops the method before
                        ' commissions are calculated.
                        If Not oCldComm.CercaCondCommerciali_CercaSconti(oCondCommerciali) Then
                            Return False
                        End If
                    End If

                    ' Discounts copied into Input because the commission lookups read
                    ' Input.dSconto1..6, not OutputSconti.
                    .Input.dSconto1 = .OutputSconti.dSconto1
                    .Input.dSconto2 = .OutputSconti.dSconto2
                    .Input.dSconto3 = .OutputSconti.dSconto3
                    .Input.dSconto4 = .OutputSconti.dSconto4
                    .Input.dSconto5 = .OutputSconti.dSconto5
                    .Input.dSconto6 = .OutputSconti.dSconto6
                End If

                If .bCalcolaProvvigioni Then
                    If bUsaVecchiaCercaProvvigioni Then
                        ' Each agent is searched only when its code is non-zero. With both codes
                        ' at 0 the legacy path fills neither OutputProvvAgente block.
                        If .Input.nCodage1 <> 0 Then
                            ' Commission for agent 1 is based on the row discounts, the two
                            ' document-level discounts dScontT1/dScontT2, the unit price and the
                            ' quantity.
                            CercaProvv(.Input.strDitta, .Input.strCodart, .Input.lConto, .Input.nClprar, .Input.nClpran, _
                                       .Input.strTipoval, .Input.bConspromo, .Input.nCodpromo, .Input.dtDatdoc, .Input.nCodage1, _
                                       .Input.dSconto1, .Input.dSconto2, .Input.dSconto3, .Input.dSconto4, .Input.dSconto5, .Input.dSconto6, _
                                       .Input.dScontT1, .Input.dScontT2, .Input.dPrezzo, .Input.strUnmis, .Input.dQuant, _
                                       .OutputProvvAgente1.dProvv, .OutputProvvAgente1.strError, .OutputProvvAgente1.nPromo, _
                                       .OutputProvvAgente1.dVprovv, .OutputProvvAgente1.strTipoval)
                        End If

                        ' Same search for the second agent, with results kept apart in
                        ' OutputProvvAgente2.
                        If .Input.nCodage2 <> 0 Then
                            CercaProvv(.Input.strDitta, .Input.strCodart, .Input.lConto, .Input.nClprar, .Input.nClpran, _
                                       .Input.strTipoval, .Input.bConspromo, .Input.nCodpromo, .Input.dtDatdoc, .Input.nCodage2, _
                                       .Input.dSconto1, .Input.dSconto2, .Input.dSconto3, .Input.dSconto4, .Input.dSconto5, .Input.dSconto6, _
                                       .Input.dScontT1, .Input.dScontT2, .Input.dPrezzo, .Input.strUnmis, .Input.dQuant, _
                                       .OutputProvvAgente2.dProvv, .OutputProvvAgente2.strError, .OutputProvvAgente2.nPromo, _
                                       .OutputProvvAgente2.dVprovv, .OutputProvvAgente2.strTipoval)
                        End If
                    Else
                        ' Object-based commission search for both agents; its False result is
                        ' passed back to the caller.
                        If Not oCldComm.CercaCondCommerciali_CercaProvvigioni(oCondCommerciali) Then
                            Return False
                        End If
                    End If
                End If

            End With

            ' Reached only when every enabled step finished without a False result.
            Return True
        Catch ex As Exception
            ' GestErrorCallThrow chooses between rethrowing as NTSException and raising a remote
            ' event. On the event branch the function ends without a Return, so the caller gets
            ' False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Positional commission search for a single agent, passed straight to oCldComm. dProvv and the
    ''' optional ByRef values carry the results back; any exception is rethrown as NTSException
    ''' after GestError.
    ''' </summary>
    Public Overridable Function CercaProvv(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal nClprar As Integer, ByVal nClpran As Integer, ByVal strTipoval As String, ByVal bConspromo As Boolean, ByVal nCodpromoin As Integer, ByVal dtDatdoc As Date, ByVal nCodage As Integer, ByVal dSc1 As Decimal, ByVal dSc2 As Decimal, ByVal dSc3 As Decimal, ByVal dSc4 As Decimal, ByVal dSc5 As Decimal, ByVal dSc6 As Decimal, ByVal dSt1 As Decimal, ByVal dSt2 As Decimal, ByVal dPrezzo As Decimal, ByVal strUnmisin As String, ByVal dQuant As Decimal, ByRef dProvv As Decimal, Optional ByRef strError As String = "", Optional ByRef nPromo As Integer = 0, Optional ByRef dVprovv As Decimal = 0, Optional ByRef strTipovalout As String = "") As Boolean
        Try
            Return oCldComm.CercaProvv(strDitta, strCodart, lConto, nClprar, nClpran, strTipoval, bConspromo, nCodpromoin, dtDatdoc, nCodage, dSc1, dSc2, dSc3, dSc4, dSc5, dSc6, dSt1, dSt2, dPrezzo, strUnmisin, dQuant, dProvv, strError, nPromo, dVprovv, strTipovalout)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

#End Region

    'RICERCA MAGAZZINI
    Public Overridable Function IsTerzista(ByVal strDitta As String, ByVal nMaga As Integer) As Boolean
        ' Result comes only from oCldComm for the given company and warehouse code.
        Try
            Return oCldComm.IsTerzista(strDitta, nMaga)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

    'CONTROLLA ESISTENZA DIBA ED OUTHOUSE che serve alla msgebox in fase di creazione ordine da CLIENTE selezionando il nomenclatore
    Public Overridable Function LeggiArtpro(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal nMagaz As Integer, ByVal strDispMultiMag As String, ByRef dttArtPro As DataTable) As Boolean
        Try
            ' dttArtPro is ByRef, so oCldComm fills the table that the caller gets back.
            Return oCldComm.LeggiArtpro(strDitta, strCodart, nFase, nMagaz, strDispMultiMag, dttArtPro)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

    'RESTITUISCE L'ESISTENZA DI UN XPRO OPPURE DA PRENDERE DA ALTRO MAGAZZINO
    Public Overridable Function TrovaEsistDaXpro(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodmaga As Integer, Optional ByVal lCommeca As Integer = 0, Optional ByVal lLotto As Integer = 0, Optional ByVal nFase As Integer = 0, Optional ByVal strUbicaz As String = " ", Optional ByRef dOrdin As Decimal = 0, Optional ByRef dImpeg As Decimal = 0, Optional ByRef dPrenot As Decimal = 0) As Decimal
        Try
            ' Returns the quantity from oCldComm; ordered, committed and reserved quantities come
            ' back through the ByRef optionals when the caller passes variables for them.
            Return oCldComm.TrovaEsistDaXpro(strDitta, strCodart, nCodmaga, lCommeca, lLotto, nFase, strUbicaz, dOrdin, dImpeg, dPrenot)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

    'RESTITUISCE L'ESISTENZA DI UN XPRO OPPURE DA PRENDERE DA ALTRO MAGAZZINO
    Public Overridable Function TrovaEsistDaXproTC(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodmaga As Integer, ByVal strTaglia As String, Optional ByVal lCommeca As Integer = 0, Optional ByVal lLotto As Integer = 0, Optional ByVal nFase As Integer = 0, Optional ByVal strUbicaz As String = " ", Optional ByRef dOrdin As Decimal = 0, Optional ByRef dImpeg As Decimal = 0, Optional ByRef dPrenot As Decimal = 0) As Decimal
        Try
            ' Same lookup as TrovaEsistDaXpro with the extra strTaglia argument forwarded in
            ' fourth position.
            Return oCldComm.TrovaEsistDaXproTC(strDitta, strCodart, nCodmaga, strTaglia, lCommeca, lLotto, nFase, strUbicaz, dOrdin, dImpeg, dPrenot)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Returns the Integer that oCldComm gives for the account and nTpbf; exceptions become
    ''' NTSException.
    ''' </summary>
    Public Overridable Function LeggiCodpagaCltipb(ByVal strDitta As String, ByVal lConto As Integer, ByVal nTpbf As Integer) As Integer
        Try
            Return oCldComm.LeggiCodpagaCltipb(strDitta, lConto, nTpbf)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

#Region " Funzioni Prezzi "

    'LETTURA UNITA' DI MISURA
    Public Overridable Function TrovaArticoUnMis(ByVal strDitta As String, ByVal strCodart As String) As String
        ' String result straight from oCldComm for the company and article.
        Try
            Return oCldComm.TrovaArticoUnMis(strDitta, strCodart)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Converts dPrezzo in place; CercaCondCommerciali relies on this ByRef update after a double
    ''' price search.
    ''' </summary>
    Public Overridable Sub ConvertiPrezzoperUM(ByVal strDitta As String, ByVal strCodart As String, ByVal strUnMisin As String, ByRef dPrezzo As Decimal, ByVal nCodValu As Integer)
        Try
            ' nCodValu is forwarded unchanged; CercaCondCommerciali passes 0 for list prices and
            ' the document currency for final prices.
            oCldComm.ConvertiPrezzoperUM(strDitta, strCodart, strUnMisin, dPrezzo, nCodValu)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Sub

    'LEGGE I DATI X IL CALCOLO DEL PREZZO X IL TERZISTA NEI DOCUMENTI CLIENTE E NELL'AGENDA
    Public Overridable Function GestioneUMPrezzo(ByVal bGestisciPrezzi As Boolean, ByVal strNomeprog As String, ByVal strTipork As String, _
                                                 ByVal bTerzista As Boolean, ByVal strCodart As String, ByVal strUnmis As String, _
                                                 ByVal strDitta As String) As Boolean
        Try
            ' Boolean decision left entirely to oCldComm, given program name, row type,
            ' subcontractor flag, article, unit and company.
            Return oCldComm.GestioneUMPrezzo(bGestisciPrezzi, strNomeprog, strTipork, bTerzista, strCodart, strUnmis, strDitta)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

#End Region

#Region " Funzioni UM "

    ''' <summary>
    ''' Converts dQtaUM in unit strUM to unit strUM2 into dQtaUM2, with strError for messages.
    ''' Defaults of "." and -1 on the optional article fields are passed through unchanged, so the
    ''' caller can supply article data or leave them at the defaults.
    ''' </summary>
    Public Overridable Function ConvQuantUM(ByVal strDitta As String, _
                                            ByVal strCodart As String, _
                                            ByVal strUM As String, _
                                            ByVal dQtaUM As Decimal, _
                                            ByVal dMis1 As Decimal, _
                                            ByVal dMis2 As Decimal, _
                                            ByVal dMis3 As Decimal, _
                                            ByVal strUM2 As String, _
                                            ByRef dQtaUM2 As Decimal, _
                                            ByRef strError As String, _
                                            Optional ByVal nRound As Integer = -1, _
                                            Optional ByVal strUnmis As String = ".", _
                                            Optional ByVal strConfez2 As String = ".", _
                                            Optional ByVal dQtacon2 As Decimal = -1, _
                                            Optional ByVal strUnmis2 As String = ".", _
                                            Optional ByVal dConver As Decimal = -1, _
                                            Optional ByVal strFormula As String = ".", _
                                            Optional ByVal strUnmis4 As String = ".") As Boolean
        Try
            Return oCldComm.ConvQuantUM(strDitta, strCodart, strUM, dQtaUM, dMis1, dMis2, dMis3, strUM2, dQtaUM2, strError, nRound, strUnmis, strConfez2, dQtacon2, strUnmis2, dConver, strFormula, strUnmis4)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Like ConvQuantUM but converts to the primary unit, also returning bDaMisure. Unlike the
    ''' other wrappers, it can turn certain exceptions into a message plus a True result.
    ''' </summary>
    Public Overridable Function ConvQuantUMP(ByVal strDitta As String, _
                                              ByVal strCodart As String, _
                                              ByVal strUM As String, _
                                              ByVal dQtaUM As Decimal, _
                                              ByVal dMis1 As Decimal, _
                                              ByVal dMis2 As Decimal, _
                                              ByVal dMis3 As Decimal, _
                                              ByRef dQtaUMP As Decimal, _
                                              ByRef bDaMisure As Boolean, _
                                              ByRef strError As String, _
                                              Optional ByVal nRound As Integer = -1, _
                                              Optional ByVal strUnmis As String = ".", _
                                              Optional ByVal strConfez2 As String = ".", _
                                              Optional ByVal dQtacon2 As Decimal = -1, _
                                              Optional ByVal strUnmis2 As String = ".", _
                                              Optional ByVal dConver As Decimal = -1, _
                                              Optional ByVal strFormula As String = ".", _
                                              Optional ByVal strUnmis4 As String = ".") As Boolean
        Try
            ' Every argument, including the optional article fields, is forwarded in declaration
            ' order.
            Return oCldComm.ConvQuantUMP(strDitta, strCodart, strUM, dQtaUM, dMis1, dMis2, dMis3, dQtaUMP, bDaMisure, strError, nRound, strUnmis, strConfez2, dQtacon2, strUnmis2, dConver, strFormula, strUnmis4)
        Catch ex As Exception
            Dim nPos As Integer
            Dim nPos2 As Integer
            ' An exception whose message holds text between two "°°°" markers is not treated as an
            ' error. The text between them is raised as a remote event, the quantity becomes 0 and
            ' the function returns True. For example, "x°°°msg°°°y" gives nPos just after the
            ' first marker and raises "msg". The text is expected to have the closing marker.
            If ex.Message.IndexOf("°°°") > -1 Then
                nPos = ex.Message.IndexOf("°°°") + 3
                nPos2 = ex.Message.IndexOf("°°°", nPos)
                ThrowRemoteEvent(New NTSEventArgs("", ex.Message.Substring(nPos, nPos2 - nPos)))
                dQtaUMP = 0
                Return True
            End If

            ' Any other exception is rethrown through GestError as in the other wrappers.
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Converts the quantity into a second unit with a default rounding of 3 unless the caller
    ''' passes nRound, result in dQtaUM2.
    ''' </summary>
    Public Overridable Function ConvQuantUMIntra2(ByVal strDitta As String, _
                                             ByVal strCodart As String, _
                                             ByVal strUM As String, _
                                             ByVal dQtaUM As Decimal, _
                                             ByVal dMis1 As Decimal, _
                                             ByVal dMis2 As Decimal, _
                                             ByVal dMis3 As Decimal, _
                                             ByRef dQtaUM2 As Decimal, _
                                             Optional ByVal nRound As Integer = 3) As Boolean
        Try
            Return oCldComm.ConvQuantUMIntra2(strDitta, strCodart, strUM, dQtaUM, dMis1, dMis2, dMis3, dQtaUM2, nRound)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Short overload: forwards literal zeros for ordered, committed and reserved quantities. Those
    ''' outputs go to temporaries and are discarded, so the caller gets only availability, net
    ''' availability and last cost.
    ''' </summary>
    Public Overridable Sub LeggiDisponibilita(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer, ByVal nFase As Integer, ByVal lCommeca As Integer, ByRef dDisponibilita As Decimal, ByRef dDisponibilitaNetta As Decimal, ByRef dUltCost As Decimal, ByVal bRilevaDisponibPerCommessa As Boolean, ByVal strDispMultiMag As String, ByVal strTestScominCome As String, Optional ByVal strGescomm As String = "?")
        Try
            LeggiDisponibilita(strDitta, strCodart, nMagaz, nFase, lCommeca, dDisponibilita, dDisponibilitaNetta, dUltCost, bRilevaDisponibPerCommessa, strDispMultiMag, strTestScominCome, 0, 0, 0, strGescomm)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Sub

    Public Overridable Sub LeggiDisponibilita(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer, _
                                              ByVal nFase As Integer, ByVal lCommeca As Integer, ByRef dDisponibilita As Decimal, _
                                              ByRef dDisponibilitaNetta As Decimal, ByRef dUltCost As Decimal, _
                                              ByVal bRilevaDisponibPerCommessa As Boolean, _
                                              ByVal strDispMultiMag As String, ByVal strTestScominCome As String, _
                                              ByRef dOrdinato As Decimal, ByRef dImpegnato As Decimal, ByRef dPrenotato As Decimal, _
                                              Optional ByVal strGescomm As String = "?")

        Try
            Dim oRetCustom As Object = Nothing
            ' The order of this list fixes the indexes read back below: 5-7 are availability, net
            ' availability and last cost; 11-13 are ordered, committed and reserved.
            Dim oParamCustom As New ArrayList(New Object() {strDitta, strCodart, nMagaz, nFase, lCommeca, dDisponibilita, dDisponibilitaNetta, dUltCost, _
                                                            bRilevaDisponibPerCommessa, strDispMultiMag, strTestScominCome, dOrdinato, dImpegnato, dPrenotato, _
                                                            strGescomm})
            ' When a custom function handles the call, the outputs are read back from the
            ' parameter list and the standard lookup is skipped. Changing the list order above
            ' would break these indexes.
            If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod, oParamCustom, oRetCustom) Then
                dDisponibilita = NTSCDec(oParamCustom(5))
                dDisponibilitaNetta = NTSCDec(oParamCustom(6))
                dUltCost = NTSCDec(oParamCustom(7))
                dOrdinato = NTSCDec(oParamCustom(11))
                dImpegnato = NTSCDec(oParamCustom(12))
                dPrenotato = NTSCDec(oParamCustom(13))
                Exit Sub
            End If

            ' oCldComm takes the ordered/committed/reserved outputs before the commission flag and
            ' warehouse parameters, an order different from this method's own signature.
            oCldComm.LeggiDisponibilita(strDitta, strCodart, nMagaz, nFase, lCommeca, dDisponibilita, dDisponibilitaNetta, dUltCost, _
            dOrdinato, dImpegnato, dPrenotato, bRilevaDisponibPerCommessa, strDispMultiMag, strTestScominCome, strGescomm)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Sub

    ' torna l'ubica predefinita x un articolo nel magazzino
    Public Overridable Function TrovaUbicazionePerMagazzino(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer) As String
        ' Starts as an empty string; on success it is replaced by the oCldComm result, on failure
        ' the exception is rethrown.
        Dim strRet As String = ""

        Try
            ' Default location for the article in warehouse nMagaz, as returned by oCldComm.
            strRet = oCldComm.TrovaUbicazionePerMagazzino(strDitta, strCodart, nMagaz)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try

        Return strRet
    End Function

#Region " Provvigioni "

    ''' <summary>
    ''' Boolean for the company and agent code, decided entirely by oCldComm.
    ''' </summary>
    Public Overridable Function AgenteGestitoSCPR(ByVal strDitta As String, ByVal nCodage As Integer) As Boolean
        Try
            Return oCldComm.AgenteGestitoSCPR(strDitta, nCodage)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

#End Region

    Public Overridable Function TrovaCodartDescrLingua(ByVal strDitta As String, ByVal strCodart As String, ByVal nLingua As Integer, ByRef strDescr As String, ByRef strDesint As String, ByRef strNote As String) As Boolean
        Try
            ' The description, internal description and notes for language nLingua come back
            ' through the three ByRef strings; the Boolean result is oCldComm's.
            Return oCldComm.TrovaCodartDescrLingua(strDitta, strCodart, nLingua, strDescr, strDesint, strNote)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Returns the code oCldComm finds for the article and customer account; bCodarfoDaBarcode and
    ''' strBarcode are forwarded for oCldComm to use.
    ''' </summary>
    Public Overridable Function TrovaCodarfoDaCodart(ByVal strCodArt As String, ByVal lContoCli As Integer, ByVal strDitta As String, ByVal bCodarfoDaBarcode As Boolean, ByVal strBarcode As String) As String
        Dim strRet As String = ""

        Try
            ' Arguments keep this method's order, with the article code first and the company
            ' third.
            strRet = oCldComm.TrovaCodarfoDaCodart(strCodArt, lContoCli, strDitta, bCodarfoDaBarcode, strBarcode)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try

        Return strRet
    End Function

    ''' <summary>
    ''' Returns the article code for a barcode; unit, quantity, packages, phase and error text come
    ''' back through the ByRef arguments filled by oCldComm.
    ''' </summary>
    Public Overridable Function TrovaCodartDaBarcode(ByVal strChild As String, ByVal strBarcode As String, ByVal strDitta As String, ByRef strUnmis As String, ByRef dQuant As Decimal, ByRef dColli As Decimal, ByRef nFaseBC As Integer, ByRef strError As String) As String
        Dim strRet As String = ""
        Try
            ' strRet stays empty only if the call throws, and in that case the exception is
            ' rethrown before the Return.
            strRet = oCldComm.TrovaCodartDaBarcode(strChild, strBarcode, strDitta, strUnmis, dQuant, dColli, nFaseBC, strError)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try

        Return strRet
    End Function

End Class
