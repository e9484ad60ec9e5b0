''' <summary>
''' Documento e promozioni su cui lavorano i calcoli delle promozioni; il chiamante imposta ogni membro.
''' </summary>
Public Class NTSPromozioni

    ''' <summary>
    ''' Defaults differ from plain zero or empty: nIncremContatoreRiga is 1, strOmaggiDesel is "N"
    ''' and strStampaRigaOmaggi is "S".
    ''' </summary>
    Public Class NTSParametri
        Public strDitta As String = ""
        Public bDaGPV As Boolean = False
        Public bDaOfferta As Boolean = False
        Public bMovimQtaLotti As Boolean = False
        Public lCausaleScontiPiede As Integer = 0
        Public lCodivaOmaggi As Integer = 0
        Public nIncremContatoreRiga As Integer = 1
        Public nPeacIvainc As Integer = 0
        Public strCodRepc As String = ""
        Public strOmaggiDesel As String = "N"
        Public strPromoNoStornoResi As String = ""
        Public strStampaRigaOmaggi As String = "S"
    End Class

    Public Parametri As New NTSParametri
    ''' <summary>
    ''' Unlike Parametri, the tables and the DataSet start as Nothing.
    ''' </summary>
    Public dttEc As DataTable
    Public dttEt As DataTable
    Public dttEcTc As DataTable
    Public dttOmaggi As DataTable
    Public dttPromo As DataTable
    Public dttMovMatr As DataTable
    Public dsPromoOmaggi As DataSet

End Class
