''' <summary>
''' Entity di base: applicazione, motore di script, strato dati ed eventi verso il chiamante.
''' </summary>
Public Class CLE__BASN

    Public oApp As CLE__APP
    Public oScript As INT__SCRIPT
    Public ocldBase As CLD__BASE
    ' BDxxxx: strato dati SytaVan.CLDxxxx
    Public strNomeDal As String = "BD__BASE"
    Public CustomClass As Object = Nothing

    Public Event RemoteEvent(ByVal sender As Object, ByRef e As NTSEventArgs)

    Public ReadOnly Property strDittaCorrente As String
        Get
            Return oApp.Ditta
        End Get
    End Property

    Public Overridable Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbmenu As Object, ByVal strTabella As String, ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
        Try
            oApp = App
            oScript = oScriptEngine
            ' Drops the first two characters of strNomeDal and prefixes "SytaVan.CLD", so the
            ' default "BD__BASE" looks up "SytaVan.CLD__BASE", and only in this assembly.
            Dim tDal As Type = GetType(CLE__BASN).Assembly.GetType("SytaVan.CLD" & strNomeDal.Substring(2))
            If tDal Is Nothing Then Throw New NTSException(oApp.Tr(Me, 0, "Strato dati |" & strNomeDal & "| non presente"))
            ocldBase = CType(Activator.CreateInstance(tDal), CLD__BASE)
            Return True
        Catch ex As Exception
            ' Any failure, including the missing data layer above, is rethrown as a new
            ' NTSException carrying GestError's text, which is the exception's Message, so the
            ' translated text survives.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Overridable Sub ThrowRemoteEvent(ByVal e As NTSEventArgs)
        ' NTSEventArgs is a class, so a RetValue set by a handler is visible to the raiser once
        ' RaiseEvent returns.
        RaiseEvent RemoteEvent(Me, e)
    End Sub

End Class
