' Holds the working state of one document as public fields that callers fill in: header, body
' rows, parameters, customer flags, discounts, dates and codes. The class also provides the setup
' and reset steps around that state. Init swaps in this class's own data-layer name, runs the base
' initialisation, keeps a typed reference to the resulting data object and then calls
' VerificaUsoCercaCondCommerciali. Init must therefore run before anything uses oCldComm. Calcola0
' zeroes every header total, VAT bucket and contribution bucket, plus the local dTotomag totals
' and flag; oTestata must be assigned before it runs.
Imports SytaVan.CLN__STD
Imports SytaVan.CLN__STRINGHE

Partial Public Class CLELBMENU
    Inherits CLE__BASN
    ''' <summary>
    ''' Typed alias of the base class's ocldBase, set only by Init; it stays Nothing until Init has
    ''' run.
    ''' </summary>
    Public oCldComm As CLDLBMENU
    Public oMenu As Object = Nothing
    Public oTestata As OutTestata
    ''' <summary>
    ''' Declared without a size, so it is Nothing until a caller allocates it.
    ''' </summary>
    Public oCorpo() As OutCorpo
    Public oPar As Parametri
    Public strTipork As String = ""   ' D/F - DA FATTE/FATTE
    Public nValuta As Integer = 0  'numero valuta
    Public dCambio As Decimal = 0  'cambio valuta (200 e non 2.00)
    Public bScorp As Boolean  ' cliente scorporante
    Public bSpeinc As Boolean  '28/07/2007 cliente SPEINC
    Public bBolli As Boolean
    Public bFlspegen As Boolean = False  '21/09/2005 Calcola base imponibile
    Public bFlcascom As Boolean = False  '21/09/2005 Calcola base imponibile
    Public dScont1 As Decimal = 0
    Public dScont2 As Decimal = 0
    Public dScoPag As Decimal = 0
    Public dtDatDoc As Date
    Public dtDatapag As Date
    Public nCodese As Integer = 0
    Public lConto As Integer = 0
    Public nCodVett As Integer = 0
    Public strPorto As String = ""
    Public nCodPaga As Integer = 0
    Public nCodntra As Integer = 0
    Private dttCiva As New DataTable
    Public dTotomagLocal As Decimal = 0
    Public dTotomagvLocal As Decimal = 0
    Public bFlspegenCalc As Boolean = False
    Public strCodartRoot As String = ""
    Public dPerqtaRoot As Decimal = 0
    Public dQuantRoot As Decimal = 0
    Public bStopFasi As Boolean
    Public bUsaVecchiaCercaPrezzo As Boolean = False
    Public bUsaVecchiaCercaSconti As Boolean = False
    Public bUsaVecchiaCercaProvvigioni As Boolean = False
    Public strTipoDisconnesso As String = ""
    Public lNegozioDisconnesso As Integer = 0
    Public strMarcatoreEan128 As String = Nothing

    Public strTipiPromozioneCumulabili As String


#Disable Warning BC42105 ' Impossibile convertire sub-espressione in un albero delle espressioni
#Disable Warning BC42106 ' Impossibile convertire sub-espressione in un albero delle espressioni
    ''' <summary>
    ''' The function only returns True; any failure inside it surfaces as an exception.
    ''' </summary>
    Public Overrides Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbmenu As Object, ByVal strTabella As String, ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
#Enable Warning BC42105 ' Impossibile convertire sub-espressione in un albero delle espressioni
#Enable Warning BC42106 ' Impossibile convertire sub-espressione in un albero delle espressioni

        ' The name is replaced before MyBase.Init so that the base call sees "BDLBMENU" instead of
        ' the generic "BD__BASE"; any other name set earlier is left untouched.
        If strNomeDal = "BD__BASE" Then
            strNomeDal = "BDLBMENU"
        End If

        Call MyBase.Init(App, oScriptEngine, oCleLbmenu, strTabella, bRemoting, strRemoteServer, strRemotePort)
        ' CType on a reference throws InvalidCastException unless the object the base created is a
        ' CLDLBMENU.
        oCldComm = CType(ocldBase, CLDLBMENU)
        ' The typed data object is initialised with oApp, which the base Init has just received.
        oCldComm.Init(oApp)

        ' Runs last, after the data object is ready, so the check can use oCldComm.
        Call VerificaUsoCercaCondCommerciali()

        Return True

    End Function

    ''' <summary>
    ''' Overridable, so a subclass can extend the reset. Nothing is computed here: it returns True
    ''' once every accumulator is back to zero.
    ''' </summary>
    Public Overridable Function Calcola0() As Boolean

        Dim i As Integer

        Try

            ' Local fields are cleared first, so they are reset even if touching oTestata then
            ' fails.
            dTotomagLocal = 0
            dTotomagvLocal = 0
            bFlspegenCalc = False

            ' If oTestata is Nothing, the first member access throws and the Catch below wraps the
            ' error.
            With oTestata

                .dTotimpocontr = 0
                .dTotimporighe = 0
                .dDiffDA = 0
                .dDiffIva = 0
                .dDiffCorpoRighe = 0

                .dImpprov = 0
                .dTotprov = 0
                .dTotprov2 = 0

                .dTotquant = 0
                .dTotcoll = 0
                .dPeso = 0
                .dPesonetto = 0
                .dTotMerce = 0
                .dTotmercev = 0
                .dTotlordo = 0
                .dTotlordov = 0
                .dTotmerceciva = 0
                .dTotmercecivav = 0
                .dTotlordociva = 0
                .dTotlordocivav = 0
                .dTotSpese = 0
                .dTotSpesev = 0
                .dTotImpon = 0
                .dTotImponv = 0
                .dTotIva = 0
                .dTotIvav = 0

                .dTotdoc = 0
                .dTotdocv = 0
                .dTotomag = 0
                .dTotomagv = 0
                .dTotdocsom = 0
                .dTotdocsomv = 0
                .dRimanenza = 0
                .dRimanenzav = 0

                .dPagato = 0
                .dPagatov = 0
                .dPagato2 = 0
                .dResto = 0
                .dAbbuono = 0
                .dAbbuonov = 0
                .dEdCompens = 0

                .dEdNonsogg = 0
                .dEdNonsoggiva = 0
                .dEdTotdapagare = 0
                .dEdTotaccscal = 0
                .dEdSpegen = 0

                .dBaseRit = 0
                .dEdRitenut = 0
                .dEdAltriprev = 0
                .dBaseSpegen = 0
                .dBaseCascom = 0
                .dEdPerspegen = 0
                .dEdCascom = 0
                .dEdPercomp = 0
                .dEdPerrite = 0

                ' Indexes 0 to 8 cover nine slots, so every VAT array, including the OMAGP ones,
                ' needs an upper bound of at least 8; a smaller array throws
                ' IndexOutOfRangeException.
                For i = 0 To 8

                    .nCodiva(i) = 0
                    .dImponib(i) = 0
                    .dImposta(i) = 0
                    .dImponibv(i) = 0
                    .dImpostav(i) = 0
                    .dImponibciva(i) = 0
                    .dImponibcivav(i) = 0

                    .nCodivaOMAGP(i) = 0
                    .dImponibOMAGP(i) = 0
                    .dImpostaOMAGP(i) = 0
                    .dImponibvOMAGP(i) = 0
                    .dImpostavOMAGP(i) = 0
                    .dImponibcivaOMAGP(i) = 0
                    .dImponibcivavOMAGP(i) = 0

                Next


                ' Indexes 0 to 20 need 21 slots in nCcontr, dImpocont and dImpcontv.
                For i = 0 To 20
                    .nCcontr(i) = 0
                    .dImpocont(i) = 0
                    .dImpcontv(i) = 0
                Next

            End With


            Return True

        Catch Err As Exception

            ' Every error, including null references and out-of-range indexes from the loops, is
            ' passed to GestError and rethrown as an NTSException, so callers never get False.
            Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))

        End Try


    End Function

End Class
