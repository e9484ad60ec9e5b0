''' <summary>
''' Strato dati di CLELBMENU: i metodi sono divisi per argomento nei file CLDLBMENU.*.vb.
''' </summary>
Partial Public Class CLDLBMENU
    Inherits CLD__BASE

End Class
