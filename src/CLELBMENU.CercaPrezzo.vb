' Holds the price-list helpers of CLELBMENU: a character filter for electronic-invoice file names,
' saving a price-list row, and several price lookups. Except the filter, each method hands its
' work to oCldComm. SalvaListino and the two fuller CercaPrezzo overloads first let
' CheckInvokeCustomFunction take over the call. When it does, its result comes back in _Dummy, and
' the lookups copy their ByRef outputs back from the packed MyPars list. Shorter overloads fill in
' fixed defaults and forward to the fuller ones. Failures become NTSException built by GestError;
' the short SalvaListino can raise a remote event instead.
Partial Public Class CLELBMENU
    Inherits CLE__BASN

#Region " Conversione Nome File File Fattura Elettronica "
  '-------------------------------------------------------------------------------------------
  Overridable Function ConvStrFileAbi(ByVal strIn As String) As String
    ' Builds a new string one character at a time, so a Nothing or empty input gives an empty
    ' result because Len returns 0 and the loop never runs.
    Dim n As Integer = 0
    Dim strBuf As String = ""
    ' Mid is 1-based, so n runs from 1 to the length inclusive.
    For n = 1 To Len(strIn)
      Select Case Mid(strIn, n, 1)
        ' The first matching Case wins, so the accented-vowel cases must stay above the letter
        ' range below. A grave or acute vowel becomes the plain vowel plus an apostrophe, so the
        ' output can be longer than the input: "Perché.xml" becomes "Perche'.xml".
        Case "à", "á"
          strBuf = strBuf & "a'"
        Case "è", "é"
          strBuf = strBuf & "e'"
        Case "ì", "í"
          strBuf = strBuf & "i'"
        Case "ò", "ó"
          strBuf = strBuf & "o'"
        Case "ù", "ú"
          strBuf = strBuf & "u'"
        ' Characters in these ranges and the listed punctuation pass through unchanged. Whether
        ' letters outside plain ASCII fall inside "a" To "z" depends on the Option Compare setting
        ' in effect, since these ranges use string comparison.
        Case "a" To "z", "A" To "Z", "0" To "9", "/", "-", "?", ":", "(", ")", ".", ",", "'", " " ' Caratteri NOT SPECIALI 
          strBuf = strBuf & Mid(strIn, n, 1)
        ' Each listed symbol becomes one space, the same result Case Else gives, so position and
        ' length are kept: "Fatt_01;A.xml" becomes "Fatt 01 A.xml".
        Case """", "$", "%", "&", "*", "+", _
           ";", "<", "=", ">", "_"
          strBuf = strBuf & " "
        Case Else
          strBuf = strBuf & " "
      End Select
    Next

    ' The result is never shorter than the input, because each input character adds one or two
    ' characters.
    ConvStrFileAbi = strBuf
  End Function
#End Region

#Region " Salvataggio Listino "
  '-------------------------------------------------------------------------------------------
  Overridable Function SalvaListino(ByVal strDitta As String, ByVal strCodart As String, _
                                    ByVal nFase As Integer, ByVal strUnmis As String, _
                                    ByVal strtipoListino As String, ByVal nListino As Integer, _
                                    ByVal lConto As Integer, ByVal strDatIni As String, _
                                    ByVal nCodlavo As Integer, ByVal nCodvalu As Integer, _
                                    ByVal nCodtpro As Integer, ByVal dPrezzo As Decimal) As Boolean
    Try

      ' Forwards to the full overload with lCoddest set to 0.
      SalvaListino = SalvaListino(strDitta, strCodart, _
                                  nFase, strUnmis, _
                                  strtipoListino, nListino, _
                                  lConto, strDatIni, _
                                  nCodlavo, nCodvalu, _
                                  nCodtpro, dPrezzo, 0)

    Catch ex As Exception
      ' GestErrorCallThrow chooses between throwing and raising a remote event. In the event
      ' branch no value was assigned, so the function returns False.
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try
  End Function

  '-------------------------------------------------------------------------------------------
  Overridable Function SalvaListino(ByVal strDitta As String, ByVal strCodart As String, _
                                    ByVal nFase As Integer, ByVal strUnmis As String, _
                                    ByVal strtipoListino As String, ByVal nListino As Integer, _
                                    ByVal lConto As Integer, ByVal strDatIni As String, _
                                    ByVal nCodlavo As Integer, ByVal nCodvalu As Integer, _
                                    ByVal nCodtpro As Integer, ByVal dPrezzo As Decimal, _
                                    ByVal lCoddest As Integer) As Boolean
    ' Filled by ValCodiceDb with the article row. It is read only from row 0.
    Dim dtb As New DataTable
    Dim strCodice As String = ""
    ' Quantity factor sent with the save. It starts at 1 but is always replaced from ar_perqta
    ' once the article row exists.
    Dim dPerqta As Decimal = 1

    Try

      Dim _Dummy As Object = Nothing

      ' Arguments are packed in signature order so a custom override receives them in the same
      ' order as the parameters.
      Dim MyPars As New ArrayList(New Object() {strDitta, strCodart, _
                                                nFase, strUnmis, _
                                                strtipoListino, nListino, _
                                                lConto, strDatIni, _
                                                nCodlavo, nCodvalu, _
                                                nCodtpro, dPrezzo, _
                                                lCoddest})

      ' When a custom class handles the call, its Boolean in _Dummy is returned and nothing is
      ' saved here.
      If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod, MyPars, _Dummy) Then
        Return CType(_Dummy, Boolean)
      End If

      ' Cerco il codice radice

      oCldComm.ValCodiceDb(strCodart, strDitta, _
                           "ARTICO", "S", "", dtb, "", "", "")

      ' An unknown article code saves nothing and returns False.
      If dtb.Rows.Count = 0 Then Return False

      ' NTSCDec turns the stored value into a Decimal before it is passed as the quantity factor
      ' to the save.
      dPerqta = NTSCDec(dtb.Rows(0)("ar_perqta"))

      ' Picks the code the price is saved under. With no root code, or with ar_prevar "S", the
      ' article's own code is used. With "1", the root is joined to the first variant: root "ABC"
      ' and ar_codvar1 "01" give "ABC01". Any other ar_prevar value uses the root alone. Or
      ' evaluates both sides.
      If NTSCStr(dtb.Rows(0)("ar_codroot")) = "" Or _
         NTSCStr(dtb.Rows(0)("ar_prevar")) = "S" Then
        strCodice = strCodart
      Else
        If NTSCStr(dtb.Rows(0)("ar_prevar")) = "1" Then
          strCodice = NTSCStr(dtb.Rows(0)("ar_codroot")) & NTSCStr(dtb.Rows(0)("ar_codvar1"))
        Else
          strCodice = NTSCStr(dtb.Rows(0)("ar_codroot"))
        End If
      End If

      ' The lookup table is emptied before the save, since only strCodice and dPerqta are needed
      ' from it.
      dtb.Clear()


      ' Saves under the resolved strCodice, not the caller's strCodart, and passes dPerqta from
      ' the article. The last argument is Nothing.
      Return oCldComm.SalvaListino(strDitta, strCodice, nFase, strUnmis, strtipoListino, nListino, _
                                   lConto, strDatIni, nCodlavo, nCodvalu, nCodtpro, dPerqta, _
                                   dPrezzo, lCoddest, Nothing)

    Catch ex As Exception

      ' Unlike the short overload, this one always throws and never raises a remote event.
      Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

    End Try
  End Function

#End Region

#Region " Ricerca prezzo "
  '-------------------------------------------------------------------------------------------
  Overridable Function CercaPrezzo(ByVal strDitta As String, ByVal strCodart As String, _
                                   ByVal nCodlavo As Integer, ByVal lConto As Integer, _
                                   ByVal nListino As Integer, ByVal strUnmisin As String, _
                                   ByVal nFase As Integer, ByVal strTipoval As String, _
                                   ByVal bConspromo As Boolean, ByVal nCodpromoin As Integer, _
                                   ByVal lLottoin As Integer, ByVal dtDatdoc As Date, _
                                   ByVal nCodvalu As Integer, ByVal dQuant As Decimal, _
                                   ByRef dPrezzo As Decimal, ByRef dPrelist As Decimal, _
                                   ByRef nCodpromo As Integer, ByRef strPrzNet As String, _
                                   Optional ByRef nPerqta As Integer = 1, Optional ByRef dDaQuant As Decimal = 0, _
                                   Optional ByRef dAquant As Decimal = 9999999999D, Optional ByRef dPerqta As Decimal = 1, _
                                   Optional ByRef strUnmisout As String = "", Optional ByRef strTipovalout As String = "", _
                                   Optional ByRef strCodCas As String = " ", Optional ByRef strErr As String = Nothing, _
                                   Optional ByRef dtDatAggOut As Date = Nothing) As Boolean
    Try
      ' Calls the 30-parameter overload. The literals 0, "" and Nothing fill the ByRef lProgr,
      ' strTipoOut and dtAData, so VB passes temporaries and those results are lost to this
      ' caller. Every other ByRef output flows back through.
      Return CercaPrezzo(strDitta, strCodart, _
                         nCodlavo, lConto, nListino, strUnmisin, nFase, strTipoval, _
                         bConspromo, nCodpromoin, lLottoin, dtDatdoc, nCodvalu, dQuant, _
                         dPrezzo, dPrelist, nCodpromo, 0, strPrzNet, _
                         "", nPerqta, dDaQuant, dAquant, dPerqta, _
                         strUnmisout, strTipovalout, strCodCas, strErr, dtDatAggOut, Nothing)

    Catch ex As Exception

      ' Any failure, including one from the forwarded call, is wrapped again by GestError and
      ' rethrown.
      Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

    End Try
  End Function

  '-------------------------------------------------------------------------------------------
  Overridable Function CercaPrezzo(ByVal strDitta As String, ByVal strCodart As String, _
                                   ByVal nCodlavo As Integer, ByVal lConto As Integer, _
                                   ByVal nListino As Integer, ByVal strUnmisin As String, _
                                   ByVal nFase As Integer, ByVal strTipoval As String, _
                                   ByVal bConspromo As Boolean, ByVal nCodpromoin As Integer, _
                                   ByVal lLottoin As Integer, ByVal dtDatdoc As Date, _
                                   ByVal nCodvalu As Integer, ByVal dQuant As Decimal, _
                                   ByRef dPrezzo As Decimal, ByRef dPrelist As Decimal, _
                                   ByRef nCodpromo As Integer, _
                                   ByRef lProgr As Integer, _
                                   ByRef strPrzNet As String, ByRef strTipoOut As String, _
                                   Optional ByRef nPerqta As Integer = 1, Optional ByRef dDaQuant As Decimal = 0, _
                                   Optional ByRef dAquant As Decimal = 9999999999D, Optional ByRef dPerqta As Decimal = 1, _
                                   Optional ByRef strUnmisout As String = "", Optional ByRef strTipovalout As String = "", _
                                   Optional ByRef strCodCas As String = " ", Optional ByRef strErr As String = Nothing, _
                                   Optional ByRef dtDatAggOut As Date = Nothing, _
                                   Optional ByRef dtAData As Date = Nothing) As Boolean
    Try

      Dim _Dummy As Object = Nothing

      ' Positions 14 to 29 hold the ByRef outputs and are read back by index below. Adding or
      ' reordering entries here breaks that copy-back.
      Dim MyPars As New ArrayList(New Object() {strDitta, strCodart, nCodlavo, lConto, nListino, _
                                                strUnmisin, nFase, strTipoval, bConspromo, nCodpromoin, _
                                                lLottoin, dtDatdoc, nCodvalu, dQuant, dPrezzo, dPrelist, _
                                                nCodpromo, lProgr, strPrzNet, strTipoOut, nPerqta, _
                                                dDaQuant, dAquant, dPerqta, strUnmisout, strTipovalout, _
                                                strCodCas, strErr, dtDatAggOut, dtAData})

      ' After a custom handler runs, indexes 14 to 29 of MyPars are read back into the ByRef
      ' parameters, so the handler returns outputs by replacing those list entries.
      If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod, MyPars, _Dummy) Then
        dPrezzo = NTSCDec(MyPars(14))
        dPrelist = NTSCDec(MyPars(15))
        nCodpromo = NTSCInt(MyPars(16))
        lProgr = NTSCInt(MyPars(17))
        strPrzNet = NTSCStr(MyPars(18))
        strTipoOut = NTSCStr(MyPars(19))
        nPerqta = NTSCInt(MyPars(20))
        dDaQuant = NTSCDec(MyPars(21))
        dAquant = NTSCDec(MyPars(22))
        dPerqta = NTSCDec(MyPars(23))
        strUnmisout = NTSCStr(MyPars(24))
        strTipovalout = NTSCStr(MyPars(25))
        strCodCas = NTSCStr(MyPars(26))
        strErr = NTSCStr(MyPars(27))
        ' CDate is used for the two dates instead of an NTSC helper, so the handler must leave a
        ' value there that can be converted to a date.
        dtDatAggOut = CDate(MyPars(28))
        dtAData = CDate(MyPars(29))

        ' The handler's Boolean in _Dummy becomes the result, and oCldComm is not called.
        Return CType(_Dummy, Boolean)

      End If

      ' The argument order differs from MyPars: lProgr moves to the end, after dtAData. Take care
      ' with this when changing either list.
      Return oCldComm.CercaPrezzo(strDitta, strCodart, nCodlavo, lConto, _
                                  nListino, strUnmisin, nFase, strTipoval, _
                                  bConspromo, nCodpromoin, lLottoin, dtDatdoc, _
                                  nCodvalu, dQuant, dPrezzo, dPrelist, nCodpromo, _
                                  strPrzNet, strTipoOut, nPerqta, dDaQuant, dAquant, _
                                  dPerqta, strUnmisout, strTipovalout, strCodCas, _
                                  strErr, dtDatAggOut, dtAData, lProgr)

    Catch ex As Exception

      Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

    End Try
  End Function
  '-------------------------------------------------------------------------------------------
  Overridable Function CercaPrezzo(ByVal strDitta As String, ByVal strCodart As String, _
                                   ByVal nCodlavo As Integer, ByVal lConto As Integer, _
                                   ByVal nListino As Integer, ByVal strUnmisin As String, _
                                   ByVal nFase As Integer, ByVal strTipoval As String, _
                                   ByVal bConspromo As Boolean, ByVal nCodpromoin As Integer, _
                                   ByVal lLottoin As Integer, ByVal dtDatdoc As Date, _
                                   ByVal nCodvalu As Integer, ByVal dQuant As Decimal, _
                                   ByRef dPrezzo As Decimal, ByRef dPrelist As Decimal, _
                                   ByRef nCodpromo As Integer, _
                                   ByRef lProgr As Integer, _
                                   ByRef strPrzNet As String, ByRef strTipoOut As String, _
                                   ByRef nPerqta As Integer, ByRef dDaQuant As Decimal, _
                                   ByRef dAquant As Decimal, ByRef dPerqta As Decimal, _
                                   ByRef strUnmisout As String, ByRef strTipovalout As String, _
                                   ByRef strCodCas As String, ByRef strErr As String, _
                                   ByRef dtDatAggOut As Date, ByRef dtAData As Date, _
                                   ByVal bNoPrelist As Boolean) As Boolean
    Try

      Dim _Dummy As Object = Nothing

      ' Same layout as the 30-parameter overload with bNoPrelist appended at index 30, so the
      ' copy-back indexes 14 to 29 stay valid.
      Dim MyPars As New ArrayList(New Object() {strDitta, strCodart, nCodlavo, lConto, nListino, strUnmisin, _
                                                nFase, strTipoval, bConspromo, nCodpromoin, lLottoin, _
                                                dtDatdoc, nCodvalu, dQuant, dPrezzo, dPrelist, nCodpromo, _
                                                lProgr, strPrzNet, strTipoOut, nPerqta, dDaQuant, _
                                                dAquant, dPerqta, strUnmisout, strTipovalout, strCodCas, _
                                                strErr, dtDatAggOut, dtAData, bNoPrelist})

      ' Copies the handler's outputs back exactly as the 30-parameter overload does. bNoPrelist is
      ' input only and is not read back.
      If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod, MyPars, _Dummy) Then
        dPrezzo = NTSCDec(MyPars(14))
        dPrelist = NTSCDec(MyPars(15))
        nCodpromo = NTSCInt(MyPars(16))
        lProgr = NTSCInt(MyPars(17))
        strPrzNet = NTSCStr(MyPars(18))
        strTipoOut = NTSCStr(MyPars(19))
        nPerqta = NTSCInt(MyPars(20))
        dDaQuant = NTSCDec(MyPars(21))
        dAquant = NTSCDec(MyPars(22))
        dPerqta = NTSCDec(MyPars(23))
        strUnmisout = NTSCStr(MyPars(24))
        strTipovalout = NTSCStr(MyPars(25))
        strCodCas = NTSCStr(MyPars(26))
        strErr = NTSCStr(MyPars(27))
        dtDatAggOut = CDate(MyPars(28))
        dtAData = CDate(MyPars(29))

        Return CType(_Dummy, Boolean)

      End If

      ' Same call as the 30-parameter overload plus bNoPrelist, again with lProgr placed after
      ' dtAData.
      Return oCldComm.CercaPrezzo(strDitta, strCodart, nCodlavo, lConto, _
                                  nListino, strUnmisin, nFase, strTipoval, _
                                  bConspromo, nCodpromoin, lLottoin, dtDatdoc, _
                                  nCodvalu, dQuant, dPrezzo, dPrelist, nCodpromo, _
                                  strPrzNet, strTipoOut, nPerqta, dDaQuant, dAquant, _
                                  dPerqta, strUnmisout, strTipovalout, strCodCas, _
                                  strErr, dtDatAggOut, dtAData, lProgr, bNoPrelist)

    Catch ex As Exception

      Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

    End Try
  End Function

  '-------------------------------------------------------------------------------------------
  Overridable Function CercaPrezzoMultiArti(ByVal strDitta As String, _
                                            ByVal nCodlavo As Integer, ByVal lConto As Integer, _
                                            ByVal nListino As Integer, ByVal strUnmisin As String, _
                                            ByVal strTipoval As String, _
                                            ByVal bConspromo As Boolean, ByVal nCodpromoin As Integer, _
                                            ByVal lLottoin As Integer, ByVal dtDatdoc As Date, _
                                            ByVal nCodvalu As Integer, ByVal dQuant As Decimal, _
                                            ByVal bNoPrelist As Boolean, ByVal lListaSel As Integer, _
                                            ByVal strWhereArtico As String, _
                                            ByRef dttListini As DataTable) As Boolean
    Try
      ' No custom hook runs here. The call passes an empty article code, phase 0, zero prices and
      ' quantities, and 1/1/1900 dates into the output slots, so those literals only fill the
      ' ByRef positions. Apart from the Boolean, the caller gets back only dttListini, with
      ' lListaSel and strWhereArtico passed through to oCldComm.
      Return oCldComm.CercaPrezzo(strDitta, "", nCodlavo, lConto, _
                                  nListino, strUnmisin, 0, strTipoval, _
                                  bConspromo, nCodpromoin, lLottoin, dtDatdoc, _
                                  nCodvalu, dQuant, 0, 0, _
                                  0, "N", " ", 0, 0, 0, _
                                  0, "", "", " ", "", #1/1/1900#, #1/1/1900#, 0, _
                                  bNoPrelist, _
                                  lListaSel, strWhereArtico, dttListini)

    Catch ex As Exception

      ' Errors are wrapped by GestError and always thrown.
      Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

    End Try
  End Function
#End Region

#Region " Ricerca prezzo VCL "
  '-------------------------------------------------------------------------------------------
  Overridable Function CercaPrezzoVCL(ByVal strDitta As String, ByVal strCodart As String, _
                                      ByVal lConto As Integer, ByVal nListino As Integer, _
                                      ByVal strTipoval As String, _
                                      ByVal dtDatdoc As Date, ByVal nCodvalu As Integer, ByVal dQuant As Decimal, _
                                      ByRef dPrezzo As Decimal, _
                                      ByRef strTipovalout As String, _
                                      ByRef dDaQuant As Decimal, ByRef dAquant As Decimal) As Boolean
    Try
      ' Passes straight to oCldComm without a custom hook. dPrezzo, strTipovalout and the quantity
      ' band in dDaQuant and dAquant come back ByRef.
      Return oCldComm.CercaPrezzoVCL(strDitta, strCodart, lConto, nListino, _
                                strTipoval, dtDatdoc, nCodvalu, dQuant, _
                                dPrezzo, strTipovalout, dDaQuant, dAquant)

    Catch ex As Exception

      Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

    End Try
  End Function
#End Region

#Region " Ricerca valore effettivo in FIFO "
  '-------------------------------------------------------------------------------------------
  Overridable Function CercaPrezzoFifo(ByVal strDitta As String, ByVal strCodart As String, _
                                       ByVal nFase As Integer, ByVal nCodmaga As Integer, ByVal dtData As String, _
                                       ByVal dQta As Decimal, _
                                       ByVal nConsEsPrenImp As Integer, _
                                       ByRef dValoretot As Decimal, ByRef strErr As String) As Decimal
    Try
      ' The Decimal result comes directly from oCldComm, with dValoretot and strErr filled ByRef.
      ' The date is passed on as the string the caller gave.
      Return oCldComm.CercaPrezzoFifo(strDitta, strCodart, nFase, nCodmaga, dtData, dQta, nConsEsPrenImp, dValoretot, strErr)

    Catch ex As Exception

      ' Any failure is wrapped by GestError and rethrown as NTSException.
      Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

    End Try
  End Function
#End Region

End Class
