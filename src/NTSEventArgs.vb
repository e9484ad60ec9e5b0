''' <summary>
''' Evento verso il chiamante: tipo ("" = messaggio, "MSG_YESNO" = domanda...), testo e risposta.
''' </summary>
Public Class NTSEventArgs
    Inherits EventArgs

    Public TipoEvento As String
    Public Message As String
    ' risposta del chiamante ("YES" per si)
    Public RetValue As String = ""

    Public Sub New(ByVal strTipo As String, ByVal strMessaggio As String)
        TipoEvento = strTipo
        Message = strMessaggio
    End Sub
End Class
