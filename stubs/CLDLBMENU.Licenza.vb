' STAND-IN: part of the licence stand-in (see Licenza.vb), on the data layer CLDLBMENU.
' It refuses: it activates nothing (the FRIENDLY edition's modules are never switched on).
Partial Public Class CLDLBMENU

    ' moduli dell'edizione FRIENDLY: nessuno viene attivato
    Public Overridable Sub AttivaModuliFriendly()
    End Sub

End Class
