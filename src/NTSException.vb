''' <summary>
''' Exception carrying only a message; CLE__BASN.Init throws this type.
''' </summary>
Public Class NTSException
    Inherits Exception

    Public Sub New(ByVal strMessaggio As String)
        MyBase.New(strMessaggio)
    End Sub
End Class
