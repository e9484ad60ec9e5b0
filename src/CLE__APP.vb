''' <summary>
''' Oggetto applicazione: ditta, utente, opzioni generali, cartelle e traduzione dei testi.
''' </summary>
Public Class CLE__APP

    ''' <summary>
    ''' TP_STANDARD is the only member, and TipoProgramma starts on it.
    ''' </summary>
    Public Enum TIPOPROGR
        TP_STANDARD = 0
    End Enum

    Public Enum NTSMsgBoxButtons
        OK = 0
        YesNo = 4
    End Enum

    ''' <summary>
    ''' Every option flag starts as False, so the computations that read them through oGvar take
    ''' their default path until the caller sets one.
    ''' </summary>
    Public Class GVAR
        Public bGestAccconf As Boolean = False
        Public bIvaSpeseIncassoDaImponibMaggiore As Boolean = False
        Public bSpesePiedeIvateDocScorporo As Boolean = False
        Public bCalcImponibProvvIgnoraScont1 As Boolean = False
        Public bCalcImponibProvvIgnoraScont2 As Boolean = False
        Public bCalcImponibProvvIgnoraScont3 As Boolean = False
        Public bCalcImponibProvvIgnoraScont4 As Boolean = False
        Public bCalcImponibProvvIgnoraScont5 As Boolean = False
        Public bCalcImponibProvvIgnoraScont6 As Boolean = False
        Public bCalcImponibProvvIgnoraScontp As Boolean = False
        Public bCalcImponibProvvIgnoraScontv As Boolean = False
        Public bCalcImponibProvvIgnoraScont1Testa As Boolean = False
        Public bCalcImponibProvvIgnoraScont2Testa As Boolean = False
        Public bCalcImponibProvvIgnoraScontoPagam As Boolean = False
    End Class

    Public Class UTENTE
        Public Nome As String = ""
    End Class

    ''' <summary>
    ''' Set from the constructor argument; CLE__BASN.strDittaCorrente reads it back.
    ''' </summary>
    Public Ditta As String = ""
    Public InfoError As Object = Nothing
    Public oGvar As New GVAR
    Public User As New UTENTE
    Public ValutaCorrente As String = "EUR"
    Public NDecQta As Integer = 3
    Public NDecImporti As Integer = 2
    Public NDecSuTempiDiba As Integer = 2
    ''' <summary>
    ''' Has two decimals, which matches NDecImporti = 2, but the two are separate fields: changing
    ''' one does not change the other.
    ''' </summary>
    Public FormatImporti As String = "#,##0.00"
    Public RptDir As String = ""
    Public ServerDir As String = ""
    Public OfficeDir As String = ""
    Public NetDir As String = ""
    Public TipoProgramma As TIPOPROGR = TIPOPROGR.TP_STANDARD

    Public Sub New(Optional ByVal strDitta As String = "")
        Ditta = strDitta
    End Sub

    ' nessuna tabella di traduzione: il testo senza i segnaposto |
    Public Function Tr(ByVal oSender As Object, ByVal lCodice As Long, ByVal strTesto As String) As String
        ' The result depends only on strTesto: Nothing gives "", and otherwise every "|" is
        ' removed, so "Strato dati |BD__BASE| non presente" becomes "Strato dati BD__BASE non
        ' presente".
        If strTesto Is Nothing Then Return ""
        Return strTesto.Replace("|", "")
    End Function

End Class
