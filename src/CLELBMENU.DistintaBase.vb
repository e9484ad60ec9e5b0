' Declares, as part of the partial CLELBMENU class, an overridable overload of
' TrattaDbDoc_TrovaFiglieLav that passes every argument unchanged to the overload taking one more
' trailing string argument, supplies an empty string for it, and returns that overload's Boolean
' result.
#Region "Imports"

Imports System.Drawing
Imports SytaVan.CLN__STD
Imports System.Data

#End Region

Partial Public Class CLELBMENU
    Inherits CLE__BASN

    '******
    'Crea Lista Ricorsivamente distinta base.
    '******
    Public Overridable Function TrattaDbDoc_TrovaFiglieLav(ByRef dttFigliOut As DataTable, ByRef dttLavOut As DataTable, ByVal strTipoArtConf As String, ByVal bUsaFiltroCommessa As Boolean, ByVal bRiportaFasiFantasmi As Boolean, ByVal bUsaFiltroPadre As Boolean, ByVal strDitta As String, ByRef strError As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal lRigaPadre As Integer, ByVal dtDatval As Date, _
                                        ByVal lCommeca As Integer, ByVal strSubc As String, ByVal lCodClie As Integer, ByVal dtDatcons As Date, ByVal dQuant As Decimal, ByVal dColli As Decimal, _
                                        ByVal lCodCena As Integer, ByVal strFamProd As String, ByVal nMagClav As Integer, ByRef lRigaFigli As Integer, ByRef dCostoLav As Decimal, ByVal strUmprz As String, ByVal strUnmis As String, ByVal strUmp As String, _
                                        ByVal nLiv As Integer, ByRef lCount As Integer, ByRef lRow As Integer, ByRef lRowFase As Integer, ByRef lFaseSucc As Integer, ByVal bFantasma As Boolean, ByVal strDescrTagliaRoot As String, ByVal strDescrTagliaPadr As String, ByVal nIndiceTagliaRoot As Integer, ByVal nIndiceTagliaPadr As Integer _
                                        , ByVal strColoreRoot As String, ByVal strColorePadr As String) As Boolean
        ' The Try exists so that a failure inside the forwarded call reaches the caller as an
        ' NTSException instead of the original exception type.
        Try
            ' Because the data tables, error text, counters, row indexes and cost are ByRef here
            ' and passed straight on, the caller sees whatever values the other overload leaves in
            ' them.
            Return TrattaDbDoc_TrovaFiglieLav(dttFigliOut, dttLavOut, strTipoArtConf, bUsaFiltroCommessa, bRiportaFasiFantasmi, bUsaFiltroPadre, strDitta, strError, strCodart, nFase, lRigaPadre, dtDatval, lCommeca, strSubc, lCodClie, dtDatcons, dQuant, dColli, lCodCena, strFamProd, nMagClav, lRigaFigli, dCostoLav, strUmprz, strUnmis, strUmp, nLiv, lCount, lRow, lRowFase, lFaseSucc, bFantasma, strDescrTagliaRoot, strDescrTagliaPadr, nIndiceTagliaRoot, nIndiceTagliaPadr, strColoreRoot, strColorePadr, "")
        Catch ex As Exception
            ' The exception is handed to GestError along with this instance and oApp.InfoError,
            ' and its result becomes the NTSException that is thrown.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

End Class
