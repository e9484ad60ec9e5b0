' Provides the discount lookup entry points of this class and a startup check that decides whether
' the legacy price, discount and commission routines are in use. Each CercaSconti overload packs
' its arguments into an ArrayList and offers the call to CheckInvokeCustomFunction. If that
' handles it, the overload copies the by-reference outputs back from the list; otherwise it
' delegates to oCldComm.CercaSconti. The shorter overloads fill in the date range or the last
' argument themselves before reaching oCldComm. VerificaUsoCercaCondCommerciali sets three Boolean
' fields, each from a setting or, when the setting is neutral, by reflecting on the runtime types
' of this object and of oCldComm.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Data.SqlClient
Imports System.Reflection

Partial Public Class CLELBMENU
    Inherits CLE__BASN

    ''' <summary>
    ''' Chains to the overload with a date range, passing Nothing for dtDaData and dtAData, so the
    ''' caller never receives that range. dDaQuant and dAquant are ByVal here, so values the callee
    ''' writes to them are lost. nPerqta, strUnmisout and strTipovalout stay ByRef and do flow back
    ''' to the caller.
    ''' </summary>
    Public Overridable Function CercaSconti(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal nClscar As Integer, ByVal nClscan As Integer, ByVal strTipoval As String, ByVal bConspromo As Boolean, ByVal nCodpromoin As Integer, ByVal dtDatdoc As Date, ByVal dQuant As Decimal, ByRef dSc1 As Decimal, ByRef dSc2 As Decimal, ByRef dSc3 As Decimal, ByRef dSc4 As Decimal, ByRef dSc5 As Decimal, ByRef dSc6 As Decimal, ByRef nPromo As Integer, ByVal strPrzNet As String, Optional ByRef nPerqta As Integer = 1, Optional ByVal dDaQuant As Decimal = 0, Optional ByVal dAquant As Decimal = 9999999999D, Optional ByRef strUnmisout As String = "", Optional ByRef strTipovalout As String = " ") As Boolean
        Try
            'importante:
            'dQuant passata per valore perchè modificata all'interno del metodo
            Return CercaSconti(strDitta, strCodart, lConto, nClscar, nClscan, strTipoval, bConspromo, nCodpromoin, dtDatdoc, dQuant, dSc1, dSc2, dSc3, dSc4, dSc5, dSc6, nPromo, strPrzNet, Nothing, Nothing, nPerqta, dDaQuant, dAquant, strUnmisout, strTipovalout)
        Catch ex As Exception
            ' Any failure, including one raised inside the chained overload, reaches the caller
            ' wrapped in an NTSException built by GestError.
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, , False))
        End Try
    End Function
    ''' <summary>
    ''' Same lookup as above, but every output, including the validity date range and the quantity
    ''' range, is ByRef and returned to the caller.
    ''' </summary>
    Public Overridable Function CercaSconti(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal nClscar As Integer, ByVal nClscan As Integer, ByVal strTipoval As String, ByVal bConspromo As Boolean, ByVal nCodpromoin As Integer, ByVal dtDatdoc As Date, ByVal dQuant As Decimal, ByRef dSc1 As Decimal, ByRef dSc2 As Decimal, ByRef dSc3 As Decimal, ByRef dSc4 As Decimal, ByRef dSc5 As Decimal, ByRef dSc6 As Decimal, ByRef nPromo As Integer, ByVal strPrzNet As String, ByRef dtDaData As Date, ByRef dtAData As Date, Optional ByRef nPerqta As Integer = 1, Optional ByRef dDaQuant As Decimal = 0, Optional ByRef dAquant As Decimal = 9999999999D, Optional ByRef strUnmisout As String = "", Optional ByRef strTipovalout As String = " ") As Boolean
        Try
            ' The position of each value in arrParams is the contract with the custom code. The
            ' read-back below uses fixed indices 10 to 24, so inserting or reordering an element
            ' here would shift every output.
            Dim objret As Object = Nothing, arrParams As New ArrayList(New Object() {strDitta, strCodart, lConto, nClscar, nClscan, strTipoval, bConspromo, nCodpromoin, dtDatdoc, dQuant, dSc1, dSc2, dSc3, dSc4, dSc5, dSc6, nPromo, strPrzNet, dtDaData, dtAData, nPerqta, dDaQuant, dAquant, strUnmisout, strTipovalout})
            ' When this returns True, a custom implementation has run. Its result is in objret,
            ' and it may have rewritten the output slots of arrParams.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod, arrParams, objret) Then
                ' Indices 0 to 9 and 17 are inputs only and are never read back; outputs start at
                ' index 10 (dSc1).
                dSc1 = NTSCDec(arrParams(10))
                dSc2 = NTSCDec(arrParams(11))
                dSc3 = NTSCDec(arrParams(12))
                dSc4 = NTSCDec(arrParams(13))
                dSc5 = NTSCDec(arrParams(14))
                dSc6 = NTSCDec(arrParams(15))
                nPromo = NTSCInt(arrParams(16))
                ' The dates are assigned straight from Object with no NTSC conversion, which
                ' compiles only because Option Strict is Off. A slot holding a non-date value
                ' would fail here at run time.
                dtDaData = arrParams(18)
                dtAData = arrParams(19)
                nPerqta = NTSCInt(arrParams(20))
                dDaQuant = NTSCDec(arrParams(21))
                dAquant = NTSCDec(arrParams(22))
                strUnmisout = NTSCStr(arrParams(23))
                strTipovalout = NTSCStr(arrParams(24))
                ' objret is an Object returned from a Boolean function. It is converted
                ' implicitly, so Nothing yields False.
                Return objret
            Else
                ' The oCldComm signature takes nPerqta through strTipovalout before the two dates,
                ' unlike this method's own order. 999999999 fills the final argument that the next
                ' overload passes as nListino.
                Return oCldComm.CercaSconti(strDitta, strCodart, lConto, nClscar, nClscan, strTipoval, bConspromo, nCodpromoin, dtDatdoc, dQuant, dSc1, dSc2, dSc3, dSc4, dSc5, dSc6, nPromo, strPrzNet, nPerqta, dDaQuant, dAquant, strUnmisout, strTipovalout, dtDaData, dtAData, 999999999)
            End If
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, , False))
        End Try
    End Function

    ''' <summary>
    ''' Adds nListino as a final input at arrParams index 25. The read-back is identical to the
    ''' previous overload, because nListino is never returned.
    ''' </summary>
    Public Overridable Function CercaSconti(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal nClscar As Integer, ByVal nClscan As Integer, ByVal strTipoval As String, ByVal bConspromo As Boolean, ByVal nCodpromoin As Integer, ByVal dtDatdoc As Date, ByVal dQuant As Decimal, ByRef dSc1 As Decimal, ByRef dSc2 As Decimal, ByRef dSc3 As Decimal, ByRef dSc4 As Decimal, ByRef dSc5 As Decimal, ByRef dSc6 As Decimal, ByRef nPromo As Integer, ByVal strPrzNet As String, ByRef dtDaData As Date, ByRef dtAData As Date, ByRef nPerqta As Integer, ByRef dDaQuant As Decimal, ByRef dAquant As Decimal, ByRef strUnmisout As String, ByRef strTipovalout As String, ByVal nListino As Integer) As Boolean
        Try
            Dim objret As Object = Nothing, arrParams As New ArrayList(New Object() {strDitta, strCodart, lConto, nClscar, nClscan, strTipoval, bConspromo, nCodpromoin, dtDatdoc, dQuant, dSc1, dSc2, dSc3, dSc4, dSc5, dSc6, nPromo, strPrzNet, dtDaData, dtAData, nPerqta, dDaQuant, dAquant, strUnmisout, strTipovalout, nListino})
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod, arrParams, objret) Then
                dSc1 = NTSCDec(arrParams(10))
                dSc2 = NTSCDec(arrParams(11))
                dSc3 = NTSCDec(arrParams(12))
                dSc4 = NTSCDec(arrParams(13))
                dSc5 = NTSCDec(arrParams(14))
                dSc6 = NTSCDec(arrParams(15))
                nPromo = NTSCInt(arrParams(16))
                dtDaData = arrParams(18)
                dtAData = arrParams(19)
                nPerqta = NTSCInt(arrParams(20))
                dDaQuant = NTSCDec(arrParams(21))
                dAquant = NTSCDec(arrParams(22))
                strUnmisout = NTSCStr(arrParams(23))
                strTipovalout = NTSCStr(arrParams(24))
                Return objret
            Else
                ' Same delegation as the overload above, but forwards the caller's nListino
                ' instead of the fixed 999999999.
                Return oCldComm.CercaSconti(strDitta, strCodart, lConto, nClscar, nClscan, strTipoval, bConspromo, nCodpromoin, dtDatdoc, dQuant, dSc1, dSc2, dSc3, dSc4, dSc5, dSc6, nPromo, strPrzNet, nPerqta, dDaQuant, dAquant, strUnmisout, strTipovalout, dtDaData, dtAData, nListino)
            End If
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, , False))
        End Try
    End Function

    ''' <summary>
    ''' Runs three independent checks in order: price, discount, commission. For each, setting value
    ''' "-1" forces the legacy flag True and "1" forces it False. Any other value, including the
    ''' default "0", falls through to reflection. If reflection finds nothing, the flag is not
    ''' assigned and keeps its previous value.
    ''' </summary>
    Public Overridable Sub VerificaUsoCercaCondCommerciali()
        ' Both method arrays start as Nothing and are filled lazily on first need, then reused by
        ' the later checks so that each type is reflected at most once.
        Dim Methods() As System.Reflection.MethodInfo = Nothing
        Dim MethodsCld() As System.Reflection.MethodInfo = Nothing
        Try
            Dim strRes As String
            strRes = oCldComm.GetSettingBus("OPZIONI", ".", ".", "UsaVecchiaCercaPrezzo", "0", ".", "0")
            If strRes = "-1" Then
                bUsaVecchiaCercaPrezzo = True
            ElseIf strRes = "1" Then
                bUsaVecchiaCercaPrezzo = False
            Else
                ' Reflection is skipped when this object's runtime type name starts with the
                ' prefix tested here. Only types outside that namespace are inspected.
                If Me.GetType().ToString.StartsWith("SytaVan.CLE") = False Then
                    Dim MethodToInspect As System.Reflection.MethodInfo
                    ' DeclaredOnly restricts the scan to methods declared on the runtime type
                    ' itself, not inherited ones. A match therefore means that type itself
                    ' declares the method, and ToLower makes the name match case-insensitive.
                    Methods = Me.GetType.GetMethods(BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.Instance)
                    For Each MethodToInspect In Methods
                        If MethodToInspect.Name.ToLower = "cercaprezzo" Then
                            bUsaVecchiaCercaPrezzo = True
                            ' Skips the rest of the price check, including the oCldComm scan,
                            ' since one match is enough to set the flag.
                            GoTo CercaConScontiPrezzo
                        End If
                    Next MethodToInspect
                End If
                ' The same test applied to oCldComm uses its own namespace prefix and a longer
                ' list of price-related method names, any one of which selects the legacy path.
                If oCldComm.GetType().ToString.StartsWith("SytaVan.CLD") = False Then
                    Dim MethodToInspect As System.Reflection.MethodInfo
                    MethodsCld = oCldComm.GetType.GetMethods(BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.Instance)
                    For Each MethodToInspect In MethodsCld
                        Select Case MethodToInspect.Name.ToLower
                            Case "cercaprezzo", "preparadatatablelistini", "preparadatatableartprox", "preparadatatableprezzofifo", "preparadatatablecostomediopond", "cercaprezzo_prelist", "cercaprezzo_listino", "cercaprezzo_costi", "cercaprezzo_valuta"
                                bUsaVecchiaCercaPrezzo = True
                                GoTo CercaConScontiPrezzo
                        End Select
                    Next MethodToInspect
                End If
            End If

CercaConScontiPrezzo:

            ' The discount check repeats the same pattern, searching both types for a declared
            ' CercaSconti method under any overload.
            strRes = oCldComm.GetSettingBus("OPZIONI", ".", ".", "UsaVecchiaCercaSconti", "0", ".", "0")
            If strRes = "-1" Then
                bUsaVecchiaCercaSconti = True
            ElseIf strRes = "1" Then
                bUsaVecchiaCercaSconti = False
            Else
                If Me.GetType().ToString.StartsWith("SytaVan.CLE") = False Then
                    Dim MethodToInspect As System.Reflection.MethodInfo
                    ' Reuses the array if the price check already filled it; it is still Nothing
                    ' when the setting decided the price flag or the type prefix caused the scan
                    ' to be skipped.
                    If Methods Is Nothing Then
                        Methods = Me.GetType.GetMethods(BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.Instance)
                    End If
                    For Each MethodToInspect In Methods
                        If MethodToInspect.Name.ToLower = "cercasconti" Then
                            bUsaVecchiaCercaSconti = True
                            GoTo VerificaProv
                        End If
                    Next MethodToInspect
                End If
                If oCldComm.GetType().ToString.StartsWith("SytaVan.CLD") = False Then
                    Dim MethodToInspect As System.Reflection.MethodInfo
                    If MethodsCld Is Nothing Then
                        MethodsCld = oCldComm.GetType.GetMethods(BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.Instance)
                    End If
                    For Each MethodToInspect In MethodsCld
                        If MethodToInspect.Name.ToLower = "cercasconti" Then
                            bUsaVecchiaCercaSconti = True
                            GoTo VerificaProv
                        End If
                    Next MethodToInspect
                End If
            End If

VerificaProv:

            ' The commission check follows the same pattern, searching for a declared CercaProvv
            ' method.
            strRes = oCldComm.GetSettingBus("OPZIONI", ".", ".", "UsaVecchiaCercaProvvigioni", "0", ".", "0")
            If strRes = "-1" Then
                bUsaVecchiaCercaProvvigioni = True
            ElseIf strRes = "1" Then
                bUsaVecchiaCercaProvvigioni = False
            Else
                If Me.GetType().ToString.StartsWith("SytaVan.CLE") = False Then
                    Dim MethodToInspect As System.Reflection.MethodInfo
                    If Methods Is Nothing Then
                        Methods = Me.GetType.GetMethods(BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.Instance)
                    End If
                    For Each MethodToInspect In Methods
                        If MethodToInspect.Name.ToLower = "cercaprovv" Then
                            bUsaVecchiaCercaProvvigioni = True
                            GoTo AfterCheck
                        End If
                    Next MethodToInspect
                End If
                If oCldComm.GetType().ToString.StartsWith("SytaVan.CLD") = False Then
                    Dim MethodToInspect As System.Reflection.MethodInfo
                    If MethodsCld Is Nothing Then
                        MethodsCld = oCldComm.GetType.GetMethods(BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.Instance)
                    End If
                    For Each MethodToInspect In MethodsCld
                        If MethodToInspect.Name.ToLower = "cercaprovv" Then
                            bUsaVecchiaCercaProvvigioni = True
                            GoTo AfterCheck
                        End If
                    Next MethodToInspect
                End If
            End If
AfterCheck:
        Catch ex As Exception
            ' GestErrorCallThrow chooses between rethrowing and raising a remote event. In the
            ' event case the method returns normally, and flags already set before the failure
            ' keep their values.
            If GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, , False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, , False)))
            End If
        End Try
    End Sub


End Class
