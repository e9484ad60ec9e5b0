''' <summary>
''' NTSEventArgs subtype with the same type-and-text constructor.
''' </summary>
Public Class SOLNONEXEventArgs
    Inherits NTSEventArgs

    Public Sub New(ByVal strTipo As String, ByVal strMessaggio As String)
        MyBase.New(strTipo, strMessaggio)
    End Sub
End Class
