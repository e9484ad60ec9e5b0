''' <summary>
''' NTSException subtype with only the message constructor.
''' </summary>
Public Class SOLNONEXException
    Inherits NTSException

    Public Sub New(ByVal strMessaggio As String)
        MyBase.New(strMessaggio)
    End Sub
End Class
