' Serves as a business layer for the CLELBMENU partial class. Most members here pass their
' arguments unchanged to oCldComm and return its result, so the work for child lookups, cycle
' lookups, variant lookups and the RiempiTTStMatr/RiempiTTStMats fills happens there. Only
' AggiornaPrezzi does arithmetic locally: it applies per-slot percentages and rounding steps read
' from a TABPDON row, then writes each price through ScriviPrezzo. CreaDynasetAlert builds an
' empty table of string columns. Verifica_Genera_Alert loads BE__SIAL at run time, wires this
' object to the entity's RemoteEvent, initialises it and hands the call on to it.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports REG = Microsoft.Win32.Registry
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Reflection

Partial Public Class CLELBMENU
    Inherits CLE__BASN

    ''' <summary>
    ''' Passes every argument straight to oCldComm with no Try block, so any exception reaches the
    ''' caller unwrapped. dttMovdis is ByRef, so a table that oCldComm creates or replaces comes
    ''' back to the caller.
    ''' </summary>
    Public Overridable Function TrattaDb_TrovaFigli(ByVal strDitta As String, ByRef dttMovdis As System.Data.DataTable, ByVal strTipoArtConf As String, ByVal strCodart As String, ByVal strCodRoot As String, _
                                       ByVal strGesvarPadr As String, ByVal bNoFiltroDataVal As Boolean, ByVal bUsaFiltroPadre As Boolean, ByVal strTipoRoot As String, ByVal dtDatValConv As Date, ByVal nSortTipoFiglio As Integer, _
                                       ByVal bEscludiFornitoDaTerz As Boolean, ByVal lCodclie As Integer, _
                                       ByVal lLotto As Integer, ByVal bUsaFiltroCommessa As Boolean, ByVal lCommeca As Integer, _
                                     ByVal strDescrTagliaPadr As String, ByVal nIndiceTagliaPadr As Integer, _
                                 ByVal bGestFase As Boolean, ByVal nFase As Integer, Optional ByVal bDbDoc As Boolean = False) As Boolean

        Return oCldComm.TrattaDb_TrovaFigli(strDitta, dttMovdis, strTipoArtConf, strCodart, strCodRoot, strGesvarPadr, bNoFiltroDataVal, bUsaFiltroPadre, strTipoRoot, dtDatValConv, nSortTipoFiglio, bEscludiFornitoDaTerz, lCodclie, lLotto, bUsaFiltroCommessa, lCommeca, strDescrTagliaPadr, nIndiceTagliaPadr, bGestFase, nFase, bDbDoc)

    End Function


    ''' <summary>
    ''' Forwards to oCldComm exactly as TrattaDb_TrovaFigli does. dttCicli is ByRef, and nothing
    ''' here catches exceptions.
    ''' </summary>
    Public Overridable Function TrattaDb_TrovaLav(ByVal strDitta As String, ByRef dttCicli As System.Data.DataTable, _
                                       ByVal nTipoOp As Integer, ByVal strTipoArtConf As String, ByVal strCodart As String, ByVal strCodRoot As String, ByVal strGesvarPadr As String, ByVal bNoFiltroDataVal As Boolean, ByVal bUsaFiltroPadre As Boolean, ByVal strTipoRoot As String, ByVal dtDatValConv As Date, _
                                       ByVal lCodclie As Integer, ByVal bUsaFiltroCommessa As Boolean, ByVal lCommeca As Integer, ByVal bGestFase As Boolean, ByVal nFase As Integer) As Boolean

        Return oCldComm.TrattaDb_TrovaLav(strDitta, dttCicli, nTipoOp, strTipoArtConf, strCodart, strCodRoot, strGesvarPadr, bNoFiltroDataVal, bUsaFiltroPadre, strTipoRoot, dtDatValConv, lCodclie, bUsaFiltroCommessa, lCommeca, bGestFase, nFase)

    End Function

    ''' <summary>
    ''' Pure forwarder with no error handling of its own; the result string comes from oCldComm.
    ''' </summary>
    Public Overridable Function TrattaDb_GetVarianteColorefiglio(ByVal strDitta As String, ByVal strCodDb As String, ByVal strRiga As String, ByVal strColorePadr As String) As String
        Return oCldComm.TrattaDb_GetVarianteColorefiglio(strDitta, strCodDb, strRiga, strColorePadr)
    End Function

    ''' <summary>
    ''' Pure forwarder. The parent size is passed as an index (nIndiceTagliaPadr), not as a
    ''' description.
    ''' </summary>
    Public Overridable Function TrattaDb_GetVarianteTagliafiglio(ByVal strDitta As String, ByVal strCodDb As String, ByVal strRiga As String, ByVal nIndiceTagliaPadr As Integer) As String
        Return oCldComm.TrattaDb_GetVarianteTagliafiglio(strDitta, strCodDb, strRiga, nIndiceTagliaPadr)
    End Function

    ''' <summary>
    ''' Returns nothing itself: the two ByRef parameters strTagliaFigl and nIndTagliaFigl carry
    ''' oCldComm's outputs back to the caller.
    ''' </summary>
    Public Overridable Sub TrattaDb_GetTagliafiglio(ByVal strDitta As String, ByVal strCodDb As String, ByVal strRiga As String, ByVal nIndiceTagliaPadr As Integer, ByRef strTagliaFigl As String, ByRef nIndTagliaFigl As Integer)
        oCldComm.TrattaDb_GetTagliafiglio(strDitta, strCodDb, strRiga, nIndiceTagliaPadr, strTagliaFigl, nIndTagliaFigl)
    End Sub

    ''' <summary>
    ''' This is the shortest of three RiempiTTStMatr overloads; each one forwards to the oCldComm
    ''' overload with the same signature. strError is ByRef, so any message oCldComm writes into it
    ''' reaches the caller.
    ''' </summary>
    Public Overridable Function RiempiTTStMatr(ByVal strDitta As String, ByVal strSTMTTStMatr As String, ByVal lSTMIITTStMatr As Integer, ByVal strSTMDaMatr As String, ByVal strSTMAMatr As String, _
                         ByVal strSTMDatIni As String, ByVal strSTMDatFin As String, ByVal nSTMDaMagaz As Integer, ByVal nSTMAMagaz As Integer, _
                         ByVal strSTMDaCodart As String, ByVal strSTMACodart As String, ByVal nSTMDaFase As Integer, ByVal nSTMAFase As Integer, _
                         ByVal lSTMDaConto As Integer, ByVal lSTMAConto As Integer, ByVal strSTMTipork As String, ByVal strSTMSerie As String, ByVal nSTMCausale As Integer, _
                         ByVal nSTMGruppo As Integer, ByVal nSTMSotGru As Integer, ByVal nSTMCodmarcini As Integer, ByVal nSTMCodmarcfin As Integer, _
                         ByVal strSTMCodcfam As String, ByVal nSTMQualeMatr As Integer, ByRef strError As String, ByVal strQuery As String) As Boolean


        Try

            Return oCldComm.RiempiTTStMatr(strDitta, strSTMTTStMatr, _
                                           lSTMIITTStMatr, strSTMDaMatr, strSTMAMatr, strSTMDatIni, strSTMDatFin, _
                                           nSTMDaMagaz, nSTMAMagaz, strSTMDaCodart, strSTMACodart, _
                                           nSTMDaFase, nSTMAFase, _
                                           lSTMDaConto, lSTMAConto, strSTMTipork, strSTMSerie, _
                                           nSTMCausale, nSTMGruppo, nSTMSotGru, nSTMCodmarcini, nSTMCodmarcfin, strSTMCodcfam, _
                                           nSTMQualeMatr, strError, strQuery)


        Catch ex As Exception
            ' When GestErrorCallThrow is True, the error is wrapped in an NTSException and thrown.
            ' Otherwise it is raised as a remote event and control leaves the Function without a
            ' Return, so the caller gets False, the Boolean default.
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False)) Else ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' <summary>
    ''' Same as the overload above, with five extra classification-level strings passed through in
    ''' order. Error handling is identical.
    ''' </summary>
    Public Overridable Function RiempiTTStMatr(ByVal strDitta As String, ByVal strSTMTTStMatr As String, ByVal lSTMIITTStMatr As Integer, ByVal strSTMDaMatr As String, ByVal strSTMAMatr As String, _
                             ByVal strSTMDatIni As String, ByVal strSTMDatFin As String, ByVal nSTMDaMagaz As Integer, ByVal nSTMAMagaz As Integer, _
                             ByVal strSTMDaCodart As String, ByVal strSTMACodart As String, ByVal nSTMDaFase As Integer, ByVal nSTMAFase As Integer, _
                             ByVal lSTMDaConto As Integer, ByVal lSTMAConto As Integer, ByVal strSTMTipork As String, ByVal strSTMSerie As String, ByVal nSTMCausale As Integer, _
                             ByVal nSTMGruppo As Integer, ByVal nSTMSotGru As Integer, ByVal nSTMCodmarcini As Integer, ByVal nSTMCodmarcfin As Integer, _
                             ByVal strSTMCodcfam As String, ByVal nSTMQualeMatr As Integer, ByRef strError As String, ByVal strQuery As String, _
                             ByVal strClassificazioneLivello1 As String, ByVal strClassificazioneLivello2 As String, ByVal strClassificazioneLivello3 As String, _
                             ByVal strClassificazioneLivello4 As String, ByVal strClassificazioneLivello5 As String) As Boolean

        Try

            Return oCldComm.RiempiTTStMatr(strDitta, strSTMTTStMatr, _
                                           lSTMIITTStMatr, strSTMDaMatr, strSTMAMatr, strSTMDatIni, strSTMDatFin, _
                                           nSTMDaMagaz, nSTMAMagaz, strSTMDaCodart, strSTMACodart, _
                                           nSTMDaFase, nSTMAFase, _
                                           lSTMDaConto, lSTMAConto, strSTMTipork, strSTMSerie, _
                                           nSTMCausale, nSTMGruppo, nSTMSotGru, nSTMCodmarcini, nSTMCodmarcfin, strSTMCodcfam, _
                                           nSTMQualeMatr, strError, strQuery, strClassificazioneLivello1, strClassificazioneLivello2, strClassificazioneLivello3, strClassificazioneLivello4, strClassificazioneLivello5)


        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False)) Else ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' <summary>
    ''' Widest RiempiTTStMatr overload. It also forwards strCodart, nCodlsar, strConto and nCodlsel
    ''' after the classification levels.
    ''' </summary>
    Public Overridable Function RiempiTTStMatr(ByVal strDitta As String, ByVal strSTMTTStMatr As String, ByVal lSTMIITTStMatr As Integer, ByVal strSTMDaMatr As String, ByVal strSTMAMatr As String, _
                         ByVal strSTMDatIni As String, ByVal strSTMDatFin As String, ByVal nSTMDaMagaz As Integer, ByVal nSTMAMagaz As Integer, _
                         ByVal strSTMDaCodart As String, ByVal strSTMACodart As String, ByVal nSTMDaFase As Integer, ByVal nSTMAFase As Integer, _
                         ByVal lSTMDaConto As Integer, ByVal lSTMAConto As Integer, ByVal strSTMTipork As String, ByVal strSTMSerie As String, ByVal nSTMCausale As Integer, _
                         ByVal nSTMGruppo As Integer, ByVal nSTMSotGru As Integer, ByVal nSTMCodmarcini As Integer, ByVal nSTMCodmarcfin As Integer, _
                         ByVal strSTMCodcfam As String, ByVal nSTMQualeMatr As Integer, ByRef strError As String, ByVal strQuery As String, _
                         ByVal strClassificazioneLivello1 As String, ByVal strClassificazioneLivello2 As String, ByVal strClassificazioneLivello3 As String, _
                         ByVal strClassificazioneLivello4 As String, ByVal strClassificazioneLivello5 As String, _
                         ByVal strCodart As String, ByVal nCodlsar As Integer, ByVal strConto As String, ByVal nCodlsel As Integer) As Boolean

        Try

            Return oCldComm.RiempiTTStMatr(strDitta, strSTMTTStMatr, _
                                           lSTMIITTStMatr, strSTMDaMatr, strSTMAMatr, strSTMDatIni, strSTMDatFin, _
                                           nSTMDaMagaz, nSTMAMagaz, strSTMDaCodart, strSTMACodart, _
                                           nSTMDaFase, nSTMAFase, _
                                           lSTMDaConto, lSTMAConto, strSTMTipork, strSTMSerie, _
                                           nSTMCausale, nSTMGruppo, nSTMSotGru, nSTMCodmarcini, nSTMCodmarcfin, strSTMCodcfam, _
                                           nSTMQualeMatr, strError, strQuery, strClassificazioneLivello1, strClassificazioneLivello2, strClassificazioneLivello3, strClassificazioneLivello4, strClassificazioneLivello5, strCodart, nCodlsar, strConto, nCodlsel)


        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False)) Else ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' <summary>
    ''' Mirrors the first RiempiTTStMatr overload but targets oCldComm.RiempiTTStMats. Note that its
    ''' range parameters keep the Matr names.
    ''' </summary>
    Public Overridable Function RiempiTTStMats(ByVal strDitta As String, ByVal strSTMTTStMats As String, ByVal lSTMIITTStMats As Integer, ByVal strSTMDaMatr As String, ByVal strSTMAMatr As String, _
                     ByVal strSTMDatIni As String, ByVal strSTMDatFin As String, ByVal nSTMDaMagaz As Integer, ByVal nSTMAMagaz As Integer, _
                     ByVal strSTMDaCodart As String, ByVal strSTMACodart As String, ByVal nSTMDaFase As Integer, ByVal nSTMAFase As Integer, _
                     ByVal lSTMDaConto As Integer, ByVal lSTMAConto As Integer, ByVal strSTMTipork As String, ByVal strSTMSerie As String, ByVal nSTMCausale As Integer, _
                     ByVal nSTMGruppo As Integer, ByVal nSTMSotGru As Integer, ByVal nSTMCodmarcini As Integer, ByVal nSTMCodmarcfin As Integer, _
                     ByVal strSTMCodcfam As String, ByVal nSTMQualeMatr As Integer, ByRef strError As String, ByVal strQuery As String) As Boolean

        Try
            Return oCldComm.RiempiTTStMats(strDitta, strSTMTTStMats, _
                                           lSTMIITTStMats, strSTMDaMatr, strSTMAMatr, strSTMDatIni, strSTMDatFin, _
                                           nSTMDaMagaz, nSTMAMagaz, strSTMDaCodart, strSTMACodart, _
                                           nSTMDaFase, nSTMAFase, _
                                           lSTMDaConto, lSTMAConto, strSTMTipork, strSTMSerie, _
                                           nSTMCausale, nSTMGruppo, nSTMSotGru, nSTMCodmarcini, nSTMCodmarcfin, strSTMCodcfam, _
                                           nSTMQualeMatr, strError, strQuery)


        Catch ex As Exception
            ' On the remote-event path this returns False, because no Return is reached.
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False)) Else ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function


    ''' <summary>
    ''' Adds the five classification-level strings, as the matching RiempiTTStMatr overload does.
    ''' </summary>
    Public Overridable Function RiempiTTStMats(ByVal strDitta As String, ByVal strSTMTTStMats As String, ByVal lSTMIITTStMats As Integer, ByVal strSTMDaMatr As String, ByVal strSTMAMatr As String, _
                 ByVal strSTMDatIni As String, ByVal strSTMDatFin As String, ByVal nSTMDaMagaz As Integer, ByVal nSTMAMagaz As Integer, _
                 ByVal strSTMDaCodart As String, ByVal strSTMACodart As String, ByVal nSTMDaFase As Integer, ByVal nSTMAFase As Integer, _
                 ByVal lSTMDaConto As Integer, ByVal lSTMAConto As Integer, ByVal strSTMTipork As String, ByVal strSTMSerie As String, ByVal nSTMCausale As Integer, _
                 ByVal nSTMGruppo As Integer, ByVal nSTMSotGru As Integer, ByVal nSTMCodmarcini As Integer, ByVal nSTMCodmarcfin As Integer, _
                 ByVal strSTMCodcfam As String, ByVal nSTMQualeMatr As Integer, ByRef strError As String, ByVal strQuery As String, _
                 ByVal strClassificazioneLivello1 As String, ByVal strClassificazioneLivello2 As String, ByVal strClassificazioneLivello3 As String, _
                 ByVal strClassificazioneLivello4 As String, ByVal strClassificazioneLivello5 As String) As Boolean

        Try
            Return oCldComm.RiempiTTStMats(strDitta, strSTMTTStMats, _
                                           lSTMIITTStMats, strSTMDaMatr, strSTMAMatr, strSTMDatIni, strSTMDatFin, _
                                           nSTMDaMagaz, nSTMAMagaz, strSTMDaCodart, strSTMACodart, _
                                           nSTMDaFase, nSTMAFase, _
                                           lSTMDaConto, lSTMAConto, strSTMTipork, strSTMSerie, _
                                           nSTMCausale, nSTMGruppo, nSTMSotGru, nSTMCodmarcini, nSTMCodmarcfin, strSTMCodcfam, _
                                           nSTMQualeMatr, strError, strQuery, strClassificazioneLivello1, strClassificazioneLivello2, strClassificazioneLivello3, strClassificazioneLivello4, strClassificazioneLivello5)


        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False)) Else ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' <summary>
    ''' Widest RiempiTTStMats overload, with the same extra article, list and account arguments as
    ''' its RiempiTTStMatr counterpart.
    ''' </summary>
    Public Overridable Function RiempiTTStMats(ByVal strDitta As String, ByVal strSTMTTStMats As String, ByVal lSTMIITTStMats As Integer, ByVal strSTMDaMatr As String, ByVal strSTMAMatr As String, _
                 ByVal strSTMDatIni As String, ByVal strSTMDatFin As String, ByVal nSTMDaMagaz As Integer, ByVal nSTMAMagaz As Integer, _
                 ByVal strSTMDaCodart As String, ByVal strSTMACodart As String, ByVal nSTMDaFase As Integer, ByVal nSTMAFase As Integer, _
                 ByVal lSTMDaConto As Integer, ByVal lSTMAConto As Integer, ByVal strSTMTipork As String, ByVal strSTMSerie As String, ByVal nSTMCausale As Integer, _
                 ByVal nSTMGruppo As Integer, ByVal nSTMSotGru As Integer, ByVal nSTMCodmarcini As Integer, ByVal nSTMCodmarcfin As Integer, _
                 ByVal strSTMCodcfam As String, ByVal nSTMQualeMatr As Integer, ByRef strError As String, ByVal strQuery As String, _
                 ByVal strClassificazioneLivello1 As String, ByVal strClassificazioneLivello2 As String, ByVal strClassificazioneLivello3 As String, _
                 ByVal strClassificazioneLivello4 As String, ByVal strClassificazioneLivello5 As String, _
                 ByVal strCodart As String, ByVal nCodlsar As Integer, ByVal strConto As String, ByVal nCodlsel As Integer) As Boolean

        Try
            Return oCldComm.RiempiTTStMats(strDitta, strSTMTTStMats, _
                                           lSTMIITTStMats, strSTMDaMatr, strSTMAMatr, strSTMDatIni, strSTMDatFin, _
                                           nSTMDaMagaz, nSTMAMagaz, strSTMDaCodart, strSTMACodart, _
                                           nSTMDaFase, nSTMAFase, _
                                           lSTMDaConto, lSTMAConto, strSTMTipork, strSTMSerie, _
                                           nSTMCausale, nSTMGruppo, nSTMSotGru, nSTMCodmarcini, nSTMCodmarcfin, strSTMCodcfam, _
                                           nSTMQualeMatr, strError, strQuery, strClassificazioneLivello1, strClassificazioneLivello2, strClassificazioneLivello3, strClassificazioneLivello4, strClassificazioneLivello5, _
                                           strCodart, nCodlsar, strConto, nCodlsel)


        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False)) Else ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' <summary>
    ''' Recomputes up to eight prices in dPrezzoNew from a base and writes each nonzero one. For
    ''' each slot the steps run in this order: optional skip, percentage markup, rounding to a step,
    ''' then ScriviPrezzo. dPrezzoNew is changed in place, and because an array is a reference
    ''' object the caller sees the final values. The array must reach index 8.
    ''' </summary>
    Public Overridable Function AggiornaPrezzi(ByVal strDitta As String, _
                               ByVal nCodpdon As Integer, ByVal strCodartIn As String, ByVal nFaseIn As Integer, ByVal nValutaIn As Integer, _
                               ByVal strUnmisIn As String, ByVal dPerqta As Decimal, _
                               ByVal dDaQuant As Decimal, ByVal dAQuant As Decimal, ByVal dtData As Date, ByVal nCodlavIn As Integer, _
                               ByVal strNetto As String, _
                               ByVal dPrezzoNew() As Decimal, _
                               ByVal bAggiornaAnche1 As Boolean) As Boolean

        Dim nCount As Integer = 0
        Dim nInizio As Integer

        Dim bAggListinoConPercZero As Boolean
        Dim dArrot As Decimal
        Dim TipoArrotondamento As String = ""

        Dim dttListin As New DataTable

        Try
            ' A zero code ends the call with False before any setting is read or any price is
            ' written.
            If nCodpdon = 0 Then
                Return False
            End If
            ' Defaults to "E" when the setting is absent. UCase makes the later comparison with
            ' "E" case-insensitive.
            TipoArrotondamento = UCase(NTSCStr(oCldComm.GetSettingBusDitt(strDitta, "BSMGELAR", "OPZIONI", ".", "TipoArrotondamento", "E", " ", "E")))
            ' The default "0" converts to False. A stored value that CBool cannot convert raises
            ' an error, which the Catch below handles.
            bAggListinoConPercZero = CBool(NTSCStr(oCldComm.GetSettingBusDitt(strDitta, "BSMGELAR", "OPZIONI", ".", "AggListinoConPercZero", "0", " ", "0")))

            ' Fills dttListin from TABPDON for this code. The loop reads only Rows(0), so an empty
            ' result makes Rows(0) raise, and that lands in the Catch.
            oCldComm.ValCodiceDb(NTSCStr(nCodpdon), strDitta, "TABPDON", "N", "", dttListin, "", "", "")

            'scrive il prezzo nel db determinato dalla colonna selezionata
            If bAggiornaAnche1 Then
                ' Slot 1 is written only on request. Otherwise the loop starts at slot 2 and slot
                ' 1 keeps its caller value.
                nInizio = 1
            Else
                nInizio = 2
            End If

            ' Slot nCount uses the columns tb_rica_<n> and tb_arro_<n> from the same row, so the
            ' row must have both columns for every slot from nInizio to 8.
            For nCount = nInizio To 8
                ' An empty branch means skip. When zero percentages are not allowed and the slot's
                ' percentage is 0, nothing is written for that slot. VB's And evaluates both
                ' sides, so tb_rica_<n> is read even when the setting is on.
                If Not bAggListinoConPercZero And NTSCDec(dttListin.Rows(0).Item("tb_rica_" & nCount)) = 0 Then
                ElseIf dPrezzoNew(nCount) <> 0 Then
                    ' A zero percentage leaves the price as given and also bypasses the step
                    ' rounding below, but the price is still written.
                    If NTSCDec(dttListin.Rows(0).Item("tb_rica_" & NTSCStr(nCount))) <> 0 Then
                        ' Markup is price × (1 + pct/100), rounded to the decimals for nValutaIn.
                        ' Example: 10.00 at 25 gives 10 + 2.50 = 12.50.
                        dPrezzoNew(nCount) = ArrDbl(dPrezzoNew(nCount) + ((dPrezzoNew(nCount) * NTSCDec(dttListin.Rows(0).Item("tb_rica_" & NTSCStr(nCount)))) / 100), _
                                              oCldComm.TrovaNdecSuPrzUn(nValutaIn))
                        ' A step of 0 means no rounding, which also avoids dividing by zero on the
                        ' next line.
                        If Not NTSCDec(dttListin.Rows(0).Item("tb_arro_" & NTSCStr(nCount))) = 0 Then
                            ' A price that is already an exact multiple of the step is left alone,
                            ' so it is never pushed up by one step.
                            If Not (dPrezzoNew(nCount) / NTSCDec(dttListin.Rows(0).Item("tb_arro_" & NTSCStr(nCount)))) = Fix(dPrezzoNew(nCount) / NTSCDec(dttListin.Rows(0).Item("tb_arro_" & NTSCStr(nCount)))) Then
                                ' Fix truncates toward zero. Example: 12.50 / 0.20 = 62.5 becomes
                                ' 62.
                                dArrot = Fix(dPrezzoNew(nCount) / NTSCDec(dttListin.Rows(0).Item("tb_arro_" & NTSCStr(nCount))))

                                ' With "E" the price moves up to the next multiple. 62 becomes 63,
                                ' so 63 × 0.20 = 12.60.
                                If TipoArrotondamento = "E" Then
                                    dArrot = dArrot + 1
                                Else
                                    ' For any other type, the already whole quotient from Fix goes
                                    ' through ArrDbl at zero decimals. With 62 this gives 12.40,
                                    ' the multiple below.
                                    dArrot = ArrDbl(dArrot, 0)
                                End If

                                ' Multiplies back by the step and rounds to the currency's price
                                ' decimals, so a result such as 12.6000001 cannot carry extra
                                ' digits.
                                dPrezzoNew(nCount) = ArrDbl(dArrot * NTSCDec(dttListin.Rows(0).Item("tb_arro_" & NTSCStr(nCount))), _
                                                oCldComm.TrovaNdecSuPrzUn(nValutaIn))
                            End If
                        End If
                    End If

                    ' Runs once for each slot with a nonzero price that was not skipped. It passes
                    ' the slot number, the adjusted price, the quantity range, the date and the
                    ' net flag, and the final True is passed unchanged on every call.
                    ScriviPrezzo(strDitta, strCodartIn, nFaseIn, nCodlavIn, " ", nCount, 0, nValutaIn, strUnmisIn, 0, dDaQuant, _
                                 dtData, dPrezzoNew(nCount), Nothing, dPerqta, dAQuant, "", strNetto, True)
                End If
            Next

            ' True means the loop finished. It does not report how many slots were actually
            ' written.
            Return True
        Catch ex As Exception
            ' The same switch as the forwarders: throw a wrapped NTSException, or raise a remote
            ' event and return False by default.
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns a new, row-less table named ALERTS, with 24 columns: codditt, strMsg, strCodLead,
    ''' strConto and strParam1 through strParam20.
    ''' </summary>
    Public Overridable Function CreaDynasetAlert() As DataTable
        Dim dttMsgOut As New DataTable
        Try
            ' Columns.Add with only a name creates String columns. An empty-string default means
            ' new rows start with "" rather than DBNull in every field.
            dttMsgOut.TableName = "ALERTS"

            'essendo una dtt di output , non lo veine compilato come un transaction
            dttMsgOut.Columns.Add("codditt").DefaultValue = ""
            dttMsgOut.Columns.Add("strMsg").DefaultValue = ""
            dttMsgOut.Columns.Add("strCodLead").DefaultValue = ""
            dttMsgOut.Columns.Add("strConto").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam1").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam2").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam3").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam4").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam5").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam6").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam7").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam8").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam9").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam10").DefaultValue = ""

            dttMsgOut.Columns.Add("strParam11").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam12").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam13").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam14").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam15").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam16").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam17").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam18").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam19").DefaultValue = ""
            dttMsgOut.Columns.Add("strParam20").DefaultValue = ""

            ' The second block assigns the same empty-string defaults again by column name, so the
            ' column set and defaults are the same as after the Add calls.
            dttMsgOut.Columns("codditt").DefaultValue = ""
            dttMsgOut.Columns("strMsg").DefaultValue = ""
            dttMsgOut.Columns("strCodLead").DefaultValue = ""
            dttMsgOut.Columns("strConto").DefaultValue = ""

            dttMsgOut.Columns("strParam1").DefaultValue = ""
            dttMsgOut.Columns("strParam2").DefaultValue = ""
            dttMsgOut.Columns("strParam3").DefaultValue = ""
            dttMsgOut.Columns("strParam4").DefaultValue = ""
            dttMsgOut.Columns("strParam5").DefaultValue = ""
            dttMsgOut.Columns("strParam6").DefaultValue = ""
            dttMsgOut.Columns("strParam7").DefaultValue = ""
            dttMsgOut.Columns("strParam8").DefaultValue = ""
            dttMsgOut.Columns("strParam9").DefaultValue = ""
            dttMsgOut.Columns("strParam10").DefaultValue = ""

            dttMsgOut.Columns("strParam11").DefaultValue = ""
            dttMsgOut.Columns("strParam12").DefaultValue = ""
            dttMsgOut.Columns("strParam13").DefaultValue = ""
            dttMsgOut.Columns("strParam14").DefaultValue = ""
            dttMsgOut.Columns("strParam15").DefaultValue = ""
            dttMsgOut.Columns("strParam16").DefaultValue = ""
            dttMsgOut.Columns("strParam17").DefaultValue = ""
            dttMsgOut.Columns("strParam18").DefaultValue = ""
            dttMsgOut.Columns("strParam19").DefaultValue = ""
            dttMsgOut.Columns("strParam20").DefaultValue = ""

            ' The table has no rows yet, so nothing is pending when it is returned to the caller.
            dttMsgOut.AcceptChanges()


            Return dttMsgOut

        Catch ex As Exception
            ' Unlike the forwarders, this always throws and never takes the remote-event route.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

#Region " Gestione Alert "
    ''' <summary>
    ''' Loads the BE__SIAL entity at run time and works with it only through reflection. The order
    ''' matters: hook the entity's RemoteEvent to this object, call Init, set the entity's oMenu
    ''' field, then call its Verifica_Genera_Alert with the same six arguments. dttMsgOutParam is
    ''' passed as a reference object, so any rows the entity adds are visible to the caller. Finally
    ''' detaches the handler on every exit path.
    ''' </summary>
    Public Overridable Function Verifica_Genera_Alert(ByVal nTipoOperazione As Integer, _
                                                      ByVal strCodditt As String, _
                                                      ByVal strProgramma As String, _
                                                      ByVal lIdEvento As Integer, _
                                                      ByVal lIdAlert As Integer, _
                                                      ByVal dttMsgOutParam As DataTable) As Boolean

        'ATTENZIONE 
        'Questa dll chiama il metodo del CLE , che deve essere sovrascitto 
        'per permettere il corretto funzionamento della procedura.

        Dim bDllGood As Boolean = False
        Dim oEntity As Object = Nothing
        Dim objEventHook As EventInfo = Nothing
        Dim objDelegate As [Delegate] = Nothing
        Dim objEvent_MethodInfo As MethodInfo = Nothing
        Dim oMethodInfo As MethodInfo = Nothing
        Dim oMemberInfo As MemberInfo = Nothing

        Dim strErrore As String = ""

        Try
            ' If the entity cannot be created, the error text from NTSIstanziaDll is put between
            ' bars in the translated message and thrown. Nothing has been hooked at that point.
            If Not NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, _
                                      "BELBMENU", "BE__SIAL", oEntity, strErrore, False, "", "") Then
                Throw New NTSException(oApp.Tr(Me, 128939609581198729, "ERRORE in fase di creazione Entity:" & vbCrLf & "|" & strErrore & "|"))
            End If

            'ATTENZIONE: ricordarsi che il metodo di gestione dell'evento deve esser sovrascritto 
            'dal padre ...
            objEvent_MethodInfo = Me.GetType.GetMethod("GestisciEventiEntitySial")

            ' GetMethod searches the run-time type of Me, so a derived class's public
            ' GestisciEventiEntitySial is found. If none is found, CreateDelegate receives Nothing
            ' and raises, which goes to the Catch.
            objEventHook = oEntity.GetType().GetEvent("RemoteEvent")
            ' The delegate is bound to this instance, so events raised by the entity call back
            ' into this object.
            objDelegate = [Delegate].CreateDelegate(objEventHook.EventHandlerType, _
               Me, objEvent_MethodInfo)

            objEventHook.AddEventHandler(oEntity, objDelegate)

            ' Set only after AddEventHandler succeeds, so Finally removes only a handler that was
            ' really added.
            bDllGood = True

            ' Init receives oApp, oScript and this object. A False result stops the call here.
            oMethodInfo = oEntity.GetType().GetMethod("Init")
            If Not CBool(oMethodInfo.Invoke(oEntity, _
                                               New Object() {oApp, _
                                              oScript, Me, "", False, _
                                                "", ""})) Then
                ' Returning here still runs Finally, so the handler is detached even when Init
                ' fails.
                Return False
            End If

            'passo i riferimenti alle variabili di menu
            oMemberInfo = oEntity.GetType.GetMember("oMenu")(0)
            ' GetMember("oMenu")(0) must be a public field: a missing member makes the index fail,
            ' and a property fails the FieldInfo cast. Both go to the Catch.
            CType(oMemberInfo, FieldInfo).SetValue(oEntity, oMenu)
            oMethodInfo = oEntity.GetType.GetMethod("Verifica_Genera_Alert")
            ' Invoke boxes the arguments and unboxes the entity's result, so CBool returns its
            ' Boolean. Exceptions thrown inside the entity arrive wrapped in a
            ' TargetInvocationException.
            Return CBool(oMethodInfo.Invoke(oEntity, New Object() {nTipoOperazione, strCodditt, strProgramma, lIdEvento, lIdAlert, dttMsgOutParam}))

        Catch ex As Exception
            ' Always rethrows as NTSException. Unlike the other members here, it never raises a
            ' remote event.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        Finally
            ' Detaching prevents the loaded entity from keeping a delegate that refers back to
            ' this object after the call.
            If bDllGood Then objEventHook.RemoveEventHandler(oEntity, objDelegate)
            ' Clears only the local reference; the entity is not disposed here.
            If oEntity IsNot Nothing Then oEntity = Nothing

        End Try

    End Function

#End Region


End Class
