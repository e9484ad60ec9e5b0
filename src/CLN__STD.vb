''' <summary>
''' Funzioni comuni: conversioni, arrotondamenti, date, gestione errori e chiamate per nome.
''' </summary>
Public Module CLN__STD

    ' lunghezza massima del codice articolo (ar_codart)
    Public Const CodartMaxLen As Integer = 50

    ' True: gli errori vengono rilanciati come NTSException; False: notificati con RemoteEvent
    Public Property GestErrorCallThrow As Boolean = True

    Private ReadOnly dtDataVuota As Date = New Date(1900, 1, 1)

    Public Function NTSCStr(ByVal oValore As Object) As String
        If oValore Is Nothing OrElse IsDBNull(oValore) Then Return ""
        Try
            Return CStr(oValore)
        Catch
            Return oValore.ToString
        End Try
    End Function

    Public Function NTSCDec(ByVal oValore As Object) As Decimal
        If oValore Is Nothing OrElse IsDBNull(oValore) Then Return 0
        Try
            If TypeOf oValore Is String AndAlso CStr(oValore).Trim = "" Then Return 0
            Return CDec(oValore)
        Catch
            Return 0
        End Try
    End Function

    ' tronca i decimali (Fix)
    Public Function NTSCInt(ByVal oValore As Object) As Integer
        Try
            Return CInt(Decimal.Truncate(NTSCDec(oValore)))
        Catch
            Return 0
        End Try
    End Function

    ' data vuota = 01/01/1900
    Public Function NTSCDate(ByVal oValore As Object) As Date
        If oValore Is Nothing OrElse IsDBNull(oValore) Then Return dtDataVuota
        If TypeOf oValore Is Date Then Return CDate(oValore)
        Try
            If NTSCStr(oValore).Trim = "" Then Return dtDataVuota
            Return CDate(oValore)
        Catch
            Return dtDataVuota
        End Try
    End Function

    ' arrotondamento commerciale (0,5 per eccesso)
    Public Function ArrDbl(ByVal dValore As Decimal, ByVal nDec As Integer) As Decimal
        Return Math.Round(dValore, nDec, MidpointRounding.AwayFromZero)
    End Function

    ' stringa per DataTable.Select
    Public Function CStrSQL(ByVal oValore As Object) As String
        Return "'" & NTSCStr(oValore).Replace("'", "''") & "'"
    End Function

    ' data per DataTable.Select, indipendente dalla cultura
    Public Function CDataSQL(ByVal oValore As Object) As String
        Return "#" & NTSCDate(oValore).ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & "#"
    End Function

    ' numero per DataTable.Select, con il punto decimale
    Public Function CDblSQL(ByVal oValore As Object) As String
        Return NTSCDec(oValore).ToString(CultureInfo.InvariantCulture)
    End Function

    ' data scritta come gg/mm/aaaa, qualunque sia la cultura
    Public Function IntSetDate(ByVal strData As String) As Date
        Return Date.ParseExact(strData, "dd/MM/yyyy", CultureInfo.InvariantCulture)
    End Function

    ' ultimo giorno del mese, come ToShortDateString
    Public Function FineMese(ByVal strData As String) As String
        Dim dtData As Date = NTSCDate(strData)
        Return New Date(dtData.Year, dtData.Month, Date.DaysInMonth(dtData.Year, dtData.Month)).ToShortDateString
    End Function

    Public Function EstFineMese(ByVal strData As String) As Boolean
        Dim dtData As Date = NTSCDate(strData)
        Return dtData.Day = Date.DaysInMonth(dtData.Year, dtData.Month)
    End Function

    ' ore.minuti (14,05 = 14:05) in ore centesimali
    Public Function ConvOra60Ora100(ByVal dOra As Decimal, ByVal nDec As Integer) As Decimal
        Dim dOre As Decimal = Decimal.Truncate(dOra)
        Return ArrDbl(dOre + (dOra - dOre) * 100D / 60D, nDec)
    End Function

    ' testo dell'errore: il messaggio di una NTSException resta quello
    Public Function GestError(ByVal ex As Object, ByVal oSender As Object, Optional ByVal strProc As String = "", Optional ByVal oInfoError As Object = Nothing, Optional ByVal strExtra As String = "", Optional ByVal bLog As Boolean = False) As String
        Dim oEx As Object = ex
        While TypeOf oEx Is TargetInvocationException AndAlso CType(oEx, Exception).InnerException IsNot Nothing
            oEx = CType(oEx, Exception).InnerException
        End While
        If TypeOf oEx Is Exception Then Return CType(oEx, Exception).Message
        If TypeOf oEx Is ErrObject Then Return CType(oEx, ErrObject).Description
        Return NTSCStr(oEx)
    End Function

    ''' <summary>
    ''' Chiama il metodo con lo stesso nome della classe personalizzata, se c'e'.
    ''' I parametri ByRef vengono riscritti nella lista.
    ''' </summary>
    Public Function CheckInvokeCustomFunction(ByVal oCustom As Object, ByVal oChiamante As Object, ByVal oMetodo As MethodBase, ByVal arParam As ArrayList, ByRef oRitorno As Object) As Boolean
        If oCustom Is Nothing OrElse oMetodo Is Nothing Then Return False
        Dim oMet As MethodInfo = Nothing
        For Each oM As MethodInfo In oCustom.GetType.GetMethods(BindingFlags.Public Or BindingFlags.Instance)
            If oM.Name = oMetodo.Name AndAlso oM.GetParameters.Length = arParam.Count Then oMet = oM : Exit For
        Next
        If oMet Is Nothing Then Return False
        Dim arValori() As Object = arParam.ToArray
        oRitorno = oMet.Invoke(oCustom, arValori)
        For i As Integer = 0 To arValori.Length - 1
            arParam(i) = arValori(i)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Crea per nome una classe di questa libreria (strDll dice da dove verrebbe).
    ''' </summary>
    Public Function NTSIstanziaDll(ByVal strServerDir As String, ByVal strNetDir As String, ByVal strDll As String, ByVal strClasse As String, ByRef oOggetto As Object, ByRef strErr As String, ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
        Dim tClasse As Type = GetType(CLN__STD).Assembly.GetType("SytaVan." & strClasse)
        If tClasse Is Nothing Then
            strErr = "Classe " & strClasse & " non presente (" & strDll & ")"
            Return False
        End If
        oOggetto = Activator.CreateInstance(tClasse)
        Return True
    End Function

End Module
