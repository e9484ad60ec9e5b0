' Collects business-layer operations over one company code (strDitta): a working-day date shift,
' checks and creation of an article built from catalogue data, and writing price, discount and
' commission rows. Most methods read per-company options with oCldComm.GetSettingBusDitt and pass
' the work to oCldComm. Each writer has a short overload that fills the trailing arguments with ""
' or 0 and calls the longer one. The longer overloads first offer the call to CustomClass through
' CheckInvokeCustomFunction, and use its result when it reports that it handled the call. Most
' exceptions come back to the caller wrapped in an NTSException built by GestError.
Option Strict Off
Option Explicit On

Imports System.Reflection
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLD__BASE
Imports SytaVan.CLE__BASE
Imports SytaVan.CLE__BASN

Partial Public Class CLELBMENU
    Inherits CLE__BASN

    ''' <summary>
    ''' Shifts a date by Number units of Interval; for days ("d") it counts working days so weekends
    ''' are skipped, unless a work-centre calendar supplies the answer. nWeekDay is accepted but not
    ''' read by this code.
    ''' </summary>
    Public Overridable Function DateAddEx(ByVal strDitta As String, ByVal Interval As String, ByVal Number As Decimal, ByVal Data As Date, Optional ByVal nCodCentro As Integer = -1, Optional ByVal nWeekDay As Integer = 0) As Date
        Try
            Dim dtRet As Date
            Dim nNumGG As Integer

            If Not IsDate(Data) Then
                Return Date.MinValue
            End If

            ' Any interval other than days goes straight to the VB DateAdd function, so months,
            ' years or hours are not adjusted for weekends.
            If Interval <> "d" Then
                Return DateAdd(Interval, Number, Data)
            End If

            ' The day count is made whole with NTSCInt; when that gives 0, the original date comes
            ' back unchanged without any weekend adjustment, even if it falls on a Saturday or
            ' Sunday.
            nNumGG = NTSCInt(Number)

            If nNumGG = 0 Then
                Return Data
            End If

            ' With a work centre given (nCodCentro other than -1), that centre's calendar is tried
            ' first; the date it writes to dtRet is used only when CaricaCalCentro returns True,
            ' otherwise the plain Monday-to-Friday count below applies.
            If Interval = "d" AndAlso nCodCentro <> -1 Then
                If oCldComm.CaricaCalCentro(strDitta, nCodCentro, nNumGG, Data, dtRet) Then
                    Return dtRet
                End If
            End If

            Dim dtDataToCalc As Date
            Dim nIndex As Integer

            ' Each loop step moves one working day, so the sign of nNumGG picks the direction and
            ' its absolute value is the number of steps.
            dtDataToCalc = Data
            If nNumGG < 0 Then
                'SOTTRAGGO
                For nIndex = 1 To Math.Abs(nNumGG)
                    ' Going back, a Monday jumps to the previous Friday and a Sunday jumps back
                    ' two days to Friday. Example: Tuesday minus 2 goes Tuesday to Monday, then
                    ' Monday to Friday. A Saturday start moves back one day to Friday.
                    Select Case dtDataToCalc.DayOfWeek
                        Case System.DayOfWeek.Monday
                            dtDataToCalc = dtDataToCalc.AddDays(-3)

                        Case System.DayOfWeek.Sunday
                            dtDataToCalc = dtDataToCalc.AddDays(-2)

                        Case Else
                            dtDataToCalc = dtDataToCalc.AddDays(-1)

                    End Select
                Next
            Else
                'SOMMO
                For nIndex = 1 To Math.Abs(nNumGG)
                    ' Going forward, a Friday jumps to Monday and a Saturday jumps two days to
                    ' Monday. Example: Thursday plus 2 goes Thursday to Friday, then Friday to
                    ' Monday. A Sunday start moves one day to Monday.
                    Select Case dtDataToCalc.DayOfWeek
                        Case System.DayOfWeek.Friday
                            dtDataToCalc = dtDataToCalc.AddDays(3)
                        Case System.DayOfWeek.Saturday
                            dtDataToCalc = dtDataToCalc.AddDays(2)
                        Case Else
                            dtDataToCalc = dtDataToCalc.AddDays(1)
                    End Select
                Next
            End If
            Return dtDataToCalc
        Catch ex As Exception
            ' Errors are not returned as values; GestError builds the message and the caller
            ' receives it inside an NTSException.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Checks the company options and reference tables needed before an article is generated from
    ''' catalogue data. It returns False with a readable reason in strError at the first problem
    ''' found, or True when every check passes. Checks run in a fixed order: code-length settings,
    ''' price-list numbers, languages 1 to 3, then the optional processing code.
    ''' </summary>
    Public Overridable Function TestPreImportaArticoDaArtest(ByVal strDitta As String, ByRef strError As String) As Boolean
        Dim bGestFase As Boolean
        Dim dttTmp As New DataTable
        Dim nTipoGen As Integer
        Dim nListIngr As Integer
        Dim nListPubb As Integer
        Dim nLavorazione As Integer
        Dim nLungExt As Integer
        Dim nLungRoot As Integer
        Dim strDescr As String = ""
        Try
            ' Each option falls back to the default given in the call when it is not set:
            ' generation type 0, price lists 11 and 12, phase handling off, processing code 200.
            nTipoGen = NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "CodartDaCatalogoTipoGen", "0", " ", "0"))
            nListPubb = NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "CodartDaCatalogoNListPubb", "11", " ", "11"))
            nListIngr = NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "CodartDaCatalogoNListIngr", "12", " ", "12"))
            ' CBool on the option string turns "0" into False and a nonzero number into True; text
            ' it cannot convert raises an error, which ends up in the Catch below rather than in
            ' strError.
            bGestFase = CBool(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "GestFaseDaCatalogo", "0", " ", "0"))
            nLavorazione = NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "LavorazioneDaCatalogo", "200", " ", "200"))

            ' Only generation types 2 and 3 need code lengths. Type 2 needs a positive extension
            ' length. Type 3 also needs a positive root length, and the two lengths together must
            ' fit CodartMaxLen. Any other type skips these checks.
            Select Case nTipoGen
                Case 2
                    nLungExt = NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "GeneraCodiceLungExt", "0", " ", "0"))
                    If nLungExt <= 0 Then
                        strError = "Valore nel Registro di Business: BSMGARTI-OPZIONI-GeneraCodiceLungExt" & vbCrLf & "non valido." & vbCrLf & "Generazione articolo non possibile!"
                        Return False
                    End If
                Case 3
                    nLungRoot = NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "GeneraCodiceLungRoot", "0", " ", "0"))
                    If nLungRoot <= 0 Then
                        strError = "Valore nel Registro di Business: BSMGARTI-OPZIONI-GeneraCodiceLungRoot" & vbCrLf & "non valido." & vbCrLf & "Generazione articolo non possibile!"
                        Return False
                    End If
                    nLungExt = NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "GeneraCodiceLungExt", "0", " ", "0"))
                    If nLungExt <= 0 Then
                        strError = "Valore nel Registro di Business: BSMGARTI-OPZIONI-GeneraCodiceLungExt" & vbCrLf & "non valido." & vbCrLf & "Generazione articolo non possibile!"
                        Return False
                    End If
                    ' Example: a root of 6 and an extension of 5 make 11, which is rejected only
                    ' when CodartMaxLen is below 11; a sum equal to CodartMaxLen passes.
                    If nLungRoot + nLungExt > CodartMaxLen Then
                        strError = "Somma dei valori nel Registro di Business:" & vbCrLf & "BSMGARTI-OPZIONI-GeneraCodiceLungRoot e BSMGARTI-OPZIONI-GeneraCodiceLungExt" & vbCrLf & "superiore a |" & CodartMaxLen.ToString() & "|. Generazione articolo non possibile!"
                        Return False
                    End If
            End Select

            ' Both price-list numbers must be at least 1; zero or a negative value, including text
            ' that NTSCInt turns into 0, stops generation.
            If nListPubb <= 0 Then
                strError = "Valore nel Registro di Business:" & vbCrLf & "BSMGARTI-OPZIONI-CodartDaCatalogoNListPubb" & vbCrLf & "inferiore di 1. Generazione articolo non possibile!"
                Return False
            End If
            If nListIngr <= 0 Then
                strError = "Valore nel Registro di Business:" & vbCrLf & "BSMGARTI-OPZIONI-CodartDaCatalogoNListIngr" & vbCrLf & "inferiore di 1. Generazione articolo non possibile!"
                Return False
            End If

            ' The same dttTmp and strDescr are handed to every ValCodiceDb lookup, and each check
            ' reads them right after its own call. Language codes 1, 2 and 3 must each exist in
            ' TABLING and have a non-empty description.
            oCldComm.ValCodiceDb("1", strDitta, "TABLING", "N", strDescr, dttTmp, "", "", "")
            If dttTmp.Rows.Count = 0 Then
                strError = "Codice lingua 1 mancante in tabella lingue." & vbCrLf & "Generazione articolo non possibile!"
                Return False
            End If
            If Len(strDescr) = 0 Then
                strError = "Descrizione codice lingua 1 mancante in tabella lingue." & vbCrLf & "Generazione articolo non possibile!"
                Return False
            End If

            oCldComm.ValCodiceDb("2", strDitta, "TABLING", "N", strDescr, dttTmp, "", "", "")
            If dttTmp.Rows.Count = 0 Then
                strError = "Codice lingua 2 mancante in tabella lingue." & vbCrLf & "Generazione articolo non possibile!"
                Return False
            End If
            If Len(strDescr) = 0 Then
                strError = "Descrizione codice lingua 2 mancante in tabella lingue." & vbCrLf & "Generazione articolo non possibile!"
                Return False
            End If

            oCldComm.ValCodiceDb("3", strDitta, "TABLING", "N", strDescr, dttTmp, "", "", "")
            If dttTmp.Rows.Count = 0 Then
                strError = "Codice lingua 3 mancante in tabella lingue." & vbCrLf & "Generazione articolo non possibile!"
                Return False
            End If
            If Len(strDescr) = 0 Then
                strError = "Descrizione codice lingua 3 mancante in tabella lingue." & vbCrLf & "Generazione articolo non possibile!"
                Return False
            End If

            ' The processing code is checked in TABLAVO only when phase handling is on; with it
            ' off, an unknown code does not stop this test.
            If bGestFase Then
                oCldComm.ValCodiceDb(NTSCStr(nLavorazione), strDitta, "TABLAVO", "N", strDescr, dttTmp, "", "", "")
                If dttTmp.Rows.Count = 0 Then
                    strError = "Codice lavorazione |" & CStr(nLavorazione) & "| impostata nella opzione LavorazioneDaCatalogo non presente nella tabella delle lavorazioni." & vbCrLf & "Generazione articolo non possibile!"
                    Return False
                End If
            End If

            ' Reaching here means no check failed, and strError has not been touched by this
            ' method.
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Gathers the company options for article generation and passes them, with the catalogue keys
    ''' (supplier article code, supplier, brand), to oCldComm.CreaArticoDaArtest. The new article
    ''' code and any error text come back through the ByRef arguments. None of the checks in
    ''' TestPreImportaArticoDaArtest run here, and the options are read again on each call.
    ''' </summary>
    Public Overridable Function CreaArticoDaArtest(ByVal strDitta As String, ByVal strAe_codartf As String, ByVal strAe_forn As String, ByVal strAe_codmarc As String, ByRef strArticoCodArt As String, ByRef strError As String) As Boolean
        Try
            Dim bGestFase As Boolean
            Dim nTipoGen, nListIngr, nListPubb As Integer
            Dim nControa As Integer = NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "Controa", "0", " ", "0"))
            Dim nControp As Integer = NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "Controp", "0", " ", "0"))
            Dim nContros As Integer = NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "Contros", "0", " ", "0"))
            Dim nFase, nLavorazione, nLungExt As Integer
            ' Root and extension lengths are read whatever the generation type is; the checks
            ' above treat them as meaningful only for types 2 and 3.
            Dim nLungRoot As Integer = NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "GeneraCodiceLungRoot", "0", " ", "0"))
            nLungExt = NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "GeneraCodiceLungExt", "0", " ", "0"))
            nTipoGen = NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "CodartDaCatalogoTipoGen", "0", " ", "0"))
            nListPubb = NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "CodartDaCatalogoNListPubb", "11", " ", "11"))
            nListIngr = NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "CodartDaCatalogoNListIngr", "12", " ", "12"))
            bGestFase = CBool(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "GestFaseDaCatalogo", "0", " ", "0"))
            nFase = NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "FaseDaCatalogo", "200", " ", "200"))
            nLavorazione = NTSCInt(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "LavorazioneDaCatalogo", "200", " ", "200"))
            Dim strDesFase As String = NTSCStr(oCldComm.GetSettingBusDitt(strDitta, "BSMGARTI", "OPZIONI", ".", "DesFaseDaCatalogo", "FINITO", " ", "FINITO"))

            ' The Boolean result of the data-layer call is returned as is; phase number,
            ' processing code and phase description (default "FINITO") are passed even when phase
            ' handling is off.
            Return oCldComm.CreaArticoDaArtest(strDitta, strAe_codartf, strAe_forn, strAe_codmarc, strArticoCodArt, strError, _
                                               nControa, nControp, nContros, nLungRoot, nLungExt, nTipoGen, nListPubb, nListIngr, _
                                               bGestFase, nFase, nLavorazione, strDesFase)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Shortest way to write a price row: it calls the longest overload with an empty expiry string
    ''' and recipient 0. The 20-argument overload is skipped, so any custom handling attached to
    ''' that overload is not offered this call.
    ''' </summary>
    Public Overridable Function ScriviPrezzo(ByVal strDitta As String, _
                         ByVal strCodartListino As String, _
                         ByVal nFase As Integer, _
                         ByVal nCodlavo As Integer, _
                         ByVal strTipo As String, _
                         ByVal nListino As Integer, _
                         ByVal lConto As Integer, _
                         ByVal nCodvalu As Integer, _
                         ByVal strUnmis As String, _
                         ByVal nCodtpro As Integer, _
                         ByVal dDaQuant As Decimal, _
                         ByVal dtDatAgg As Date, _
                         ByVal dPrezzo As Decimal, _
                         ByVal dtDatscadPromo As Date, _
                         ByVal dPerqta As Decimal, _
                         ByVal dAquant As Decimal, _
                         ByVal strNote As String, _
                         ByVal strNetto As String, _
                         ByVal bUpdateexistingrk As Boolean) As Integer


        Try
            Return ScriviPrezzo(strDitta, strCodartListino, nFase, nCodlavo, strTipo, nListino, lConto, nCodvalu, strUnmis, _
                                nCodtpro, dDaQuant, dtDatAgg, dPrezzo, dtDatscadPromo, dPerqta, dAquant, strNote, strNetto, _
                                bUpdateexistingrk, "", 0)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Price write with a price-list expiry given as a string. It offers the call to CustomClass
    ''' first; if nothing handles it, it continues with recipient 0.
    ''' </summary>
    Public Overridable Function ScriviPrezzo(ByVal strDitta As String, _
                         ByVal strCodartListino As String, _
                         ByVal nFase As Integer, _
                         ByVal nCodlavo As Integer, _
                         ByVal strTipo As String, _
                         ByVal nListino As Integer, _
                         ByVal lConto As Integer, _
                         ByVal nCodvalu As Integer, _
                         ByVal strUnmis As String, _
                         ByVal nCodtpro As Integer, _
                         ByVal dDaQuant As Decimal, _
                         ByVal dtDatAgg As Date, _
                         ByVal dPrezzo As Decimal, _
                         ByVal dtDatscadPromo As Date, _
                         ByVal dPerqta As Decimal, _
                         ByVal dAquant As Decimal, _
                         ByVal strNote As String, _
                         ByVal strNetto As String, _
                         ByVal bUpdateexistingrk As Boolean, _
                         ByVal strDataScadenzaListino As String) As Integer


        Try
            Dim objResult As Object = Nothing
            ' The arguments go into the array in declaration order, so a custom handler gets them
            ' by position; adding a parameter means adding its slot here in the same place.
            Dim arrPar(19) As Object
            arrPar(0) = strDitta
            arrPar(1) = strCodartListino
            arrPar(2) = nFase
            arrPar(3) = nCodlavo
            arrPar(4) = strTipo
            arrPar(5) = nListino
            arrPar(6) = lConto
            arrPar(7) = nCodvalu
            arrPar(8) = strUnmis
            arrPar(9) = nCodtpro
            arrPar(10) = dDaQuant
            arrPar(11) = dtDatAgg
            arrPar(12) = dPrezzo
            arrPar(13) = dtDatscadPromo
            arrPar(14) = dPerqta
            arrPar(15) = dAquant
            arrPar(16) = strNote
            arrPar(17) = strNetto
            arrPar(18) = bUpdateexistingrk
            arrPar(19) = strDataScadenzaListino
            Dim oArrPar As New System.Collections.ArrayList(arrPar)

            ' When the custom hook reports that it handled the call, its result goes through
            ' NTSCInt and is returned, and the standard path below does not run.
            If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod(), oArrPar, objResult) Then
                Return CLN__STD.NTSCInt(objResult)
            End If

            ' Recipient 0 leads to the 21-argument overload, where the custom hook is tried again
            ' for that signature before the data layer writes the row.
            Return ScriviPrezzo(strDitta, strCodartListino, nFase, nCodlavo, strTipo, nListino, lConto, nCodvalu, strUnmis, _
                                nCodtpro, dDaQuant, dtDatAgg, dPrezzo, dtDatscadPromo, dPerqta, dAquant, strNote, strNetto, bUpdateexistingrk, _
                                strDataScadenzaListino, 0)

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Fullest price write. After the custom hook, it calls oCldComm.ScriviPrezzo with every
    ''' argument plus Nothing as the last one, and returns that Integer.
    ''' </summary>
    Public Overridable Function ScriviPrezzo(ByVal strDitta As String, _
                             ByVal strCodartListino As String, _
                             ByVal nFase As Integer, _
                             ByVal nCodlavo As Integer, _
                             ByVal strTipo As String, _
                             ByVal nListino As Integer, _
                             ByVal lConto As Integer, _
                             ByVal nCodvalu As Integer, _
                             ByVal strUnmis As String, _
                             ByVal nCodtpro As Integer, _
                             ByVal dDaQuant As Decimal, _
                             ByVal dtDatAgg As Date, _
                             ByVal dPrezzo As Decimal, _
                             ByVal dtDatscadPromo As Date, _
                             ByVal dPerqta As Decimal, _
                             ByVal dAquant As Decimal, _
                             ByVal strNote As String, _
                             ByVal strNetto As String, _
                             ByVal bUpdateexistingrk As Boolean, _
                             ByVal strDataScadenzaListino As String, _
                             ByVal lCoddest As Integer) As Integer

        Try
            Dim objResult As Object = Nothing
            Dim arrPar(20) As Object
            arrPar(0) = strDitta
            arrPar(1) = strCodartListino
            arrPar(2) = nFase
            arrPar(3) = nCodlavo
            arrPar(4) = strTipo
            arrPar(5) = nListino
            arrPar(6) = lConto
            arrPar(7) = nCodvalu
            arrPar(8) = strUnmis
            arrPar(9) = nCodtpro
            arrPar(10) = dDaQuant
            arrPar(11) = dtDatAgg
            arrPar(12) = dPrezzo
            arrPar(13) = dtDatscadPromo
            arrPar(14) = dPerqta
            arrPar(15) = dAquant
            arrPar(16) = strNote
            arrPar(17) = strNetto
            arrPar(18) = bUpdateexistingrk
            arrPar(19) = strDataScadenzaListino
            arrPar(20) = lCoddest
            Dim oArrPar As New System.Collections.ArrayList(arrPar)

            ' Same hook pattern as the shorter overload, but with 21 slots, so a handler for this
            ' signature sees the recipient code at position 20.
            If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod(), oArrPar, objResult) Then
                Return CLN__STD.NTSCInt(objResult)
            End If

            ' This is the only price overload that reaches the data layer directly; both shorter
            ' ones end up here.
            Return oCldComm.ScriviPrezzo(strDitta, strCodartListino, nFase, nCodlavo, strTipo, nListino, lConto, nCodvalu, strUnmis, _
                                nCodtpro, dDaQuant, dtDatAgg, dPrezzo, dtDatscadPromo, dPerqta, dAquant, strNote, strNetto, bUpdateexistingrk, strDataScadenzaListino, _
                                lCoddest, Nothing)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>
    ''' Discount write without a recipient code; it calls the longer overload with lCoddest 0, so
    ''' custom handling and the data-layer write both happen there.
    ''' </summary>
    Public Overridable Function ScriviSconto(ByVal strDitta As String, _
                                 ByVal strCodart As String, _
                                 ByVal nFase As Integer, _
                                 ByVal lConto As Integer, _
                                 ByVal nClscan As Integer, _
                                 ByVal nClscar As Integer, _
                                 ByVal nCodtpro As Integer, _
                                 ByVal dDaQuant As Decimal, _
                                 ByVal dAquant As Decimal, _
                                 ByVal dtDatAgg As Date, _
                                 ByVal dtDatscadPromo As Date, _
                                 ByVal strUnmis As String, _
                                 ByVal dScont1 As Decimal, _
                                 ByVal dScont2 As Decimal, _
                                 ByVal dScont3 As Decimal, _
                                 ByVal dScont4 As Decimal, _
                                 ByVal dScont5 As Decimal, _
                                 ByVal dScont6 As Decimal, _
                                 ByVal bUpdateexistingrk As Boolean) As Boolean

        Try
            Return ScriviSconto(strDitta, strCodart, nFase, lConto, nClscan, nClscar, nCodtpro, dDaQuant, dAquant, dtDatAgg, dtDatscadPromo, strUnmis, dScont1, dScont2, dScont3, dScont4, dScont5, dScont6, bUpdateexistingrk, 0)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>
    ''' Writes a discount row with up to six discount values for an article, phase, account and
    ''' class combination over a quantity range and date span. Custom handling gets the first
    ''' chance, then oCldComm.
    ''' </summary>
    Public Overridable Function ScriviSconto(ByVal strDitta As String, _
                                         ByVal strCodart As String, _
                                         ByVal nFase As Integer, _
                                         ByVal lConto As Integer, _
                                         ByVal nClscan As Integer, _
                                         ByVal nClscar As Integer, _
                                         ByVal nCodtpro As Integer, _
                                         ByVal dDaQuant As Decimal, _
                                         ByVal dAquant As Decimal, _
                                         ByVal dtDatAgg As Date, _
                                         ByVal dtDatscadPromo As Date, _
                                         ByVal strUnmis As String, _
                                         ByVal dScont1 As Decimal, _
                                         ByVal dScont2 As Decimal, _
                                         ByVal dScont3 As Decimal, _
                                         ByVal dScont4 As Decimal, _
                                         ByVal dScont5 As Decimal, _
                                         ByVal dScont6 As Decimal, _
                                         ByVal bUpdateexistingrk As Boolean, _
                                         ByVal lCoddest As Integer) As Boolean

        Try
            Dim objResult As Object = Nothing
            ' Twenty slots in declaration order, with the recipient code last at position 19.
            Dim arrPar(19) As Object
            arrPar(0) = strDitta
            arrPar(1) = strCodart
            arrPar(2) = nFase
            arrPar(3) = lConto
            arrPar(4) = nClscan
            arrPar(5) = nClscar
            arrPar(6) = nCodtpro
            arrPar(7) = dDaQuant
            arrPar(8) = dAquant
            arrPar(9) = dtDatAgg
            arrPar(10) = dtDatscadPromo
            arrPar(11) = strUnmis
            arrPar(12) = dScont1
            arrPar(13) = dScont2
            arrPar(14) = dScont3
            arrPar(15) = dScont4
            arrPar(16) = dScont5
            arrPar(17) = dScont6
            arrPar(18) = bUpdateexistingrk
            arrPar(19) = lCoddest
            Dim oArrPar As New System.Collections.ArrayList(arrPar)

            ' A handled custom call returns its result through CBool; a result that cannot be read
            ' as a Boolean raises an error, which the Catch wraps.
            If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod(), oArrPar, objResult) Then
                Return CBool(objResult)
            End If

            ' Nothing is passed as the final data-layer argument, as in the price and commission
            ' writers.
            Return oCldComm.ScriviSconto(strDitta, strCodart, nFase, lConto, nClscan, nClscar, nCodtpro, dDaQuant, dAquant, dtDatAgg, dtDatscadPromo, strUnmis, dScont1, dScont2, dScont3, dScont4, dScont5, dScont6, bUpdateexistingrk, lCoddest, Nothing)

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>
    ''' Commission write without a recipient code; it calls the longer overload with lCoddest 0.
    ''' </summary>
    Public Overridable Function ScriviProvvig(ByVal strDitta As String, _
                                 ByVal strCodart As String, _
                                 ByVal lCodcage As Integer, _
                                 ByVal lConto As Integer, _
                                 ByVal nClpran As Integer, _
                                 ByVal nClprar As Integer, _
                                 ByVal nCodtpro As Integer, _
                                 ByVal dtDatAgg As Date, _
                                 ByVal dtDatscadPromo As Date, _
                                 ByVal dProvv As Decimal, _
                                 ByVal dVprovv As Decimal, _
                                 ByVal strUnmis As String, _
                                 ByVal bUpdateexistingrk As Boolean) As Boolean
        Try
            Return ScriviProvvig(strDitta, strCodart, lCodcage, lConto, nClpran, nClprar, nCodtpro, dtDatAgg, dtDatscadPromo, dProvv, dVprovv, strUnmis, bUpdateexistingrk, 0)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Writes a commission row (a percentage in dProvv and a value in dVprovv) for an article,
    ''' agent-category and account combination. Custom handling is tried first, then the row goes to
    ''' oCldComm.ScriviProvvig.
    ''' </summary>
    Public Overridable Function ScriviProvvig(ByVal strDitta As String, _
                                   ByVal strCodart As String, _
                                   ByVal lCodcage As Integer, _
                                   ByVal lConto As Integer, _
                                   ByVal nClpran As Integer, _
                                   ByVal nClprar As Integer, _
                                   ByVal nCodtpro As Integer, _
                                   ByVal dtDatAgg As Date, _
                                   ByVal dtDatscadPromo As Date, _
                                   ByVal dProvv As Decimal, _
                                   ByVal dVprovv As Decimal, _
                                   ByVal strUnmis As String, _
                                   ByVal bUpdateexistingrk As Boolean, _
                                   ByVal lCoddest As Integer) As Boolean

        Try
            Dim objResult As Object = Nothing
            ' Fourteen slots in declaration order, with the recipient code last at position 13.
            Dim arrPar(13) As Object
            arrPar(0) = strDitta
            arrPar(1) = strCodart
            arrPar(2) = lCodcage
            arrPar(3) = lConto
            arrPar(4) = nClpran
            arrPar(5) = nClprar
            arrPar(6) = nCodtpro
            arrPar(7) = dtDatAgg
            arrPar(8) = dtDatscadPromo
            arrPar(9) = dProvv
            arrPar(10) = dVprovv
            arrPar(11) = strUnmis
            arrPar(12) = bUpdateexistingrk
            arrPar(13) = lCoddest
            Dim oArrPar As New System.Collections.ArrayList(arrPar)

            ' A custom result is turned into the Boolean return with CBool, and the data layer is
            ' then skipped.
            If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod(), oArrPar, objResult) Then
                Return CBool(objResult)
            End If

            ' The update flag is passed through unchanged, so whether an existing matching row
            ' gets overwritten is decided in the data layer.
            Return oCldComm.ScriviProvvig(strDitta, strCodart, lCodcage, lConto, nClpran, nClprar, nCodtpro, dtDatAgg, dtDatscadPromo, _
                                          dProvv, dVprovv, strUnmis, bUpdateexistingrk, lCoddest, Nothing)

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>
    ''' Passes the table name to oCldComm.LeggiCampiPerHlvl and returns its result, with the field
    ''' list coming back in dttOut. Error handling here differs from the other methods: an exception
    ''' is thrown only when GestErrorCallThrow says so.
    ''' </summary>
    Public Overridable Function LeggiCampiPerHlvl(ByVal strTabella As String, ByRef dttOut As DataTable) As Boolean
        Try
            Return oCldComm.LeggiCampiPerHlvl(strTabella, dttOut)
        Catch ex As Exception
            ' When GestErrorCallThrow is True, the error is thrown wrapped in an NTSException, as
            ' in the other methods.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ' Otherwise the error goes out as a remote event and the function ends without a
            ' Return, so the caller gets False, the default for Boolean, and dttOut holds whatever
            ' the failed call left in it.
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

End Class
