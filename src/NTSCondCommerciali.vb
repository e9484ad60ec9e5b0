''' <summary>
''' Parametri e risultati della ricerca congiunta di prezzo, sconti e provvigioni.
''' </summary>
Public Class NTSCondCommerciali

    ''' <summary>
    ''' Inputs of the search; strings default to "", numbers to 0 and flags to False.
    ''' </summary>
    Public Class NTSInput
        Public strDitta As String = ""
        Public strCodart As String = ""
        Public nCodlavo As Integer = 0
        Public lConto As Integer = 0
        Public nListino As Integer = 0
        Public strTipoval As String = ""
        Public bConspromo As Boolean = False
        Public nCodpromo As Integer = 0
        Public lLotto As Integer = 0
        ''' <summary>
        ''' Date.Today is read when each NTSInput is created, not when the search runs, so a reused
        ''' instance keeps the creation day.
        ''' </summary>
        Public dtDatdoc As Date = Date.Today
        Public nCodvalu As Integer = 0
        Public nFase As Integer = 0
        Public dQuant As Decimal = 0
        Public dColli As Decimal = 0
        Public strUnmis As String = ""
        Public strUmp As String = ""
        Public strWhereArtico As String = ""
        Public lListaSel As Integer = 0
        Public bNoPrelist As Boolean = False
        Public strCodCas As String = ""
        Public bConsideraPrezziUnmis As Boolean = False
        Public bPrezziPerUnmis As Boolean = False
        Public bGestionePrezzi As Boolean = False
        Public strPrzNet As String = ""
        Public dDivisorePrezzo As Decimal = 0
        Public dPrezzo As Decimal = 0
        Public nClscar As Integer = 0
        Public nClscan As Integer = 0
        Public dSconto1 As Decimal = 0
        Public dSconto2 As Decimal = 0
        Public dSconto3 As Decimal = 0
        Public dSconto4 As Decimal = 0
        Public dSconto5 As Decimal = 0
        Public dSconto6 As Decimal = 0
        Public nCodage1 As Integer = 0
        Public nCodage2 As Integer = 0
        Public nClprar As Integer = 0
        Public nClpran As Integer = 0
        Public dScontT1 As Decimal = 0
        Public dScontT2 As Decimal = 0
    End Class

    ''' <summary>
    ''' Price result; dtDatAgg and dtAData have no initializer, so they start at the Date default
    ''' (01/01/0001), not at the 01/01/1900 that NTSCDate uses for an empty date.
    ''' </summary>
    Public Class NTSOutputPrezzo
        Public dttListini As DataTable = Nothing
        Public strCodCas As String = ""
        Public dPrezzo As Decimal = 0
        Public dPrelist As Decimal = 0
        Public nCodpromo As Integer = 0
        Public lProgr As Integer = 0
        Public strPrzNet As String = ""
        Public strTipo As String = ""
        Public nPerqta As Integer = 0
        Public dDaQuant As Decimal = 0
        Public dAquant As Decimal = 0
        Public dPerqta As Decimal = 0
        Public strUnmis As String = ""
        Public strTipoval As String = ""
        Public strErr As String = ""
        Public dtDatAgg As Date
        Public dtAData As Date
        Public bDoppiaRicerca As Boolean = False
    End Class

    ''' <summary>
    ''' Discount result; dtDaData and dtAData likewise start at the Date default rather than the
    ''' 01/01/1900 empty date.
    ''' </summary>
    Public Class NTSOutputSconti
        Public dSconto1 As Decimal = 0
        Public dSconto2 As Decimal = 0
        Public dSconto3 As Decimal = 0
        Public dSconto4 As Decimal = 0
        Public dSconto5 As Decimal = 0
        Public dSconto6 As Decimal = 0
        Public nPromo As Integer = 0
        Public dtDaData As Date
        Public dtAData As Date
        Public nPerqta As Integer = 0
        Public dDaQuant As Decimal = 0
        Public dAquant As Decimal = 0
        Public strUnmis As String = ""
        Public strTipoval As String = ""
    End Class

    ''' <summary>
    ''' Commission result; two separate instances are kept, so the values for Agente1 and Agente2
    ''' never share a field.
    ''' </summary>
    Public Class NTSOutputProvv
        Public dProvv As Decimal = 0
        Public strError As String = ""
        Public nPromo As Integer = 0
        Public dVprovv As Decimal = 0
        Public strTipoval As String = ""
    End Class

    ''' <summary>
    ''' All three calculations are on by default; the caller turns off the ones it does not need.
    ''' </summary>
    Public bCalcolaPrezzo As Boolean = True
    Public bCalcolaSconti As Boolean = True
    Public bCalcolaProvvigioni As Boolean = True
    ''' <summary>
    ''' Input and the four outputs are created with each NTSCondCommerciali, so a fresh object
    ''' starts with default values everywhere.
    ''' </summary>
    Public Input As New NTSInput
    Public OutputPrezzo As New NTSOutputPrezzo
    Public OutputSconti As New NTSOutputSconti
    Public OutputProvvAgente1 As New NTSOutputProvv
    Public OutputProvvAgente2 As New NTSOutputProvv

End Class
