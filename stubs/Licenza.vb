' STAND-IN: the licence of the application (licensed modules per company and the FRIENDLY edition flag).
' The licence server cannot be had here, so this stand-in always refuses: no module, FRIENDLY False.
Public Module Licenza

    Public Enum EnumModuliExtraBit
        PICKING = 1
    End Enum

    Public Enum EnumModuliSupBit
        PKGROUPAGE = 1
    End Enum

    Public ReadOnly FRIENDLY As Boolean = False

    ' bit dei moduli extra concessi alla ditta: nessuno
    Public Function ModuliExtDittaDitt(ByVal strDitta As String) As Integer
        Return 0
    End Function

    ' bit dei moduli supplementari concessi alla ditta: nessuno
    Public Function ModuliSupDittaDitt(ByVal strDitta As String) As Integer
        Return 0
    End Function

End Module
