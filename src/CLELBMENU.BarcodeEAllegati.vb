' Resolves an article code from a barcode or from a code plus account number, turns an
' organisation contact into a display description, and records attached files for a company. The
' data work itself is done by oCldComm. Each method catches any exception and rethrows it as an
' NTSException built by GestError. Only the barcode lookup first offers the call to a custom
' override through CheckInvokeCustomFunction. LegOrgaDitt validates its input and chooses which
' description columns to join, while ScriviAllole reads company settings and splits the file path
' before saving.
Imports SytaVan.CLN__STD

Partial Public Class CLELBMENU
    Inherits CLE__BASN

#Region "Funzioni Private"
#End Region


#Region "Funzioni di gestione interne"
#End Region

#Region "Funzioni Richiamabili da Stored Procedure"
#End Region

#Region "Funzioni Pubbliche"
#End Region

    ''' <summary>
    ''' Fills every ByRef output either from a custom implementation or from oCldComm, so callers
    ''' get the same outputs whichever path runs.
    ''' </summary>
    Public Overridable Function TrovaCodartDaBarcode(ByVal strChild As String, ByVal strBarcode As String, ByVal strDitta As String, ByRef strUnmis As String, ByRef dQuant As Decimal, ByRef dColli As Decimal, ByRef nFaseBC As Integer, ByRef strError As String, ByRef dsBarcode As DataSet) As String
        Try
            ' The arguments are packed in parameter order so that indices 3 to 8 map back to the
            ' ByRef parameters; any change to the signature must also change those indices.
            Dim args As New ArrayList(New Object() {strChild, strBarcode, strDitta, strUnmis, dQuant, dColli, nFaseBC, strError, dsBarcode})
            Dim oRitorno As Object = Nothing
            ' A custom handler signals that it took the call by returning True. Its results come
            ' back only through args and oRitorno, so each ByRef value is copied out here and the
            ' default data call is skipped.
            If SytaVan.CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod, args, oRitorno) Then
                strUnmis = SytaVan.CLN__STD.NTSCStr(args(3))
                dQuant = SytaVan.CLN__STD.NTSCDec(args(4))
                dColli = SytaVan.CLN__STD.NTSCDec(args(5))
                nFaseBC = SytaVan.CLN__STD.NTSCInt(args(6))
                strError = SytaVan.CLN__STD.NTSCStr(args(7))
                ' args(8) is cast, not converted, so a custom implementation must leave a DataSet
                ' or Nothing in that slot or the cast throws.
                dsBarcode = CType(args(8), DataSet)
                Return CStr(oRitorno)
            End If
            TrovaCodartDaBarcode = ""
            TrovaCodartDaBarcode = oCldComm.TrovaCodartDaBarcode(strChild, strBarcode, strDitta, strUnmis, dQuant, dColli, nFaseBC, strError, dsBarcode)
        Catch Err As Exception
            ' Any failure, including one from the custom path, reaches the caller as an
            ' NTSException.
            Throw New NTSException(SytaVan.CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' Has no custom-function hook and passes its arguments straight to oCldComm.
    ''' </summary>
    Public Overridable Function TrovaCodartDaCodarfo(ByVal strCodarfo As String, ByVal lContoCli As Integer, ByVal strDitta As String, ByRef strError As String) As String
        Try
            TrovaCodartDaCodarfo = ""
            TrovaCodartDaCodarfo = oCldComm.TrovaCodartDaCodarfo(strCodarfo, lContoCli, strDitta, strError)
        Catch Err As Exception
            Throw New NTSException(SytaVan.CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when a description was written to strOut. Every other normal exit returns
    ''' False with strOut cleared, and strError is set on all of them except the optional-and-empty
    ''' case.
    ''' </summary>
    Public Overridable Function LegOrgaDitt(ByVal strDitta As String, ByVal strValuein As String, ByVal bObbl As Boolean, ByRef strOut As String, ByRef strError As String) As Boolean
        Dim dsRaas As DataSet = Nothing
        Try
            LegOrgaDitt = False
            ' When bObbl is False, a value that reads as zero is accepted silently: the result is
            ' False and no error text is set.
            If CLN__STD.NTSCInt(strValuein) = 0 And bObbl = False Then
                strOut = ""
                Exit Function
            End If

            ' Reached with a non-zero value or when the contact is mandatory, so a zero here means
            ' a required value is missing.
            If Val(strValuein) = 0 Then
                strError = "Risorsa-Contatto obbligatorio."
                strOut = ""
                Exit Function
            End If
            ' The text is rewritten as the integer form given by NTSCInt before it goes to the
            ' data layer.
            strValuein = CLN__STD.NTSCStr(CLN__STD.NTSCInt(strValuein))
            oCldComm.LegOrgaDitt(strDitta, strValuein, bObbl, strOut, strError, dsRaas)

            If dsRaas.Tables("ORGANIG").Rows.Count = 0 Then
                strError = "Risorsa-Contatto inesistente."
                strOut = ""
            Else
                If NTSCStr(dsRaas.Tables("ORGANIG").Rows(0).Item("tb_descont")) = "" And NTSCStr(dsRaas.Tables("ORGANIG").Rows(0).Item("og_descont")) = "" Then
                    strError = "Dati insufficenti per effettuare la decodifica."
                    strOut = ""
                Else

                    ' og_codcont chooses the source: zero takes the og_ pair and anything else the
                    ' tb_ pair. Example: og_codcont 0, og_descont "A" and og_descont2 "B" give "A
                    ' B". The space is always added, so an empty second part leaves a trailing
                    ' space.
                    If NTSCInt(dsRaas.Tables("ORGANIG").Rows(0).Item("og_codcont")) = 0 Then
                        strOut = NTSCStr(dsRaas.Tables("ORGANIG").Rows(0).Item("og_descont")) & " " & NTSCStr(dsRaas.Tables("ORGANIG").Rows(0).Item("og_descont2"))
                    Else
                        strOut = NTSCStr(dsRaas.Tables("ORGANIG").Rows(0).Item("tb_descont")) & " " & NTSCStr(dsRaas.Tables("ORGANIG").Rows(0).Item("tb_descont2"))
                    End If
                    LegOrgaDitt = True
                    Exit Function
                End If
            End If
        Catch Err As Exception
            Throw New NTSException(SytaVan.CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Overridable Function ScriviAllole(ByVal strDitta As String, ByVal strDLLChiamante As String, ByVal strTipo As String, ByVal strTipork As String, ByVal strTipodoc As String, ByVal nAnnoDoc As Integer, ByVal strSerieDoc As String, ByVal lNumdoc As Integer, ByVal lRigadoc As Integer, ByVal lCodice As Integer, ByVal lControp As Integer, ByVal strStrcod As String, ByVal lCommeca As Integer, ByVal lLotto As Integer, ByVal strMatric As String, ByVal strDescr As String, ByVal bSovrascrivi As Boolean, ByVal strPercorsoFile As String, Optional ByVal lCodlead As Integer = 0, Optional ByVal lCodoppo As Integer = 0, Optional ByVal lCodchia As Integer = 0, Optional ByVal lNumcontr As Integer = 0) As Boolean
        Dim dsAlleg As DataSet = Nothing
        Dim bRet As Boolean
        Try
            ' The option is read under the caller's module name with default "0". CBool turns "0"
            ' into False, so nothing is written unless the option is set. A value that is neither
            ' numeric nor Boolean makes CBool throw, and that exception is wrapped below.
            Dim bOleAtt As Boolean = CBool(oCldComm.GetSettingBusDitt(strDitta, strDLLChiamante, "OPZIONI", ".", "GeneraAllole", "0", " ", "0"))
            If bOleAtt = False Then
                Return False
            Else
                ' The base folder falls back to oApp.OfficeDir when no setting is found.
                Dim strCartella As String = oCldComm.GetSettingBusDitt(strDitta, "BS--AOLE", "OPZIONI", ".", "Cartella_per_documenti", oApp.OfficeDir, " ", oApp.OfficeDir)
                Dim strPercorsoFile1 As String = ""
                Dim strNomeFile As String = ""
                Dim temp As String
                ' The prefix match, folder and separator, ignores case. The +2 skips both.
                ' Example: folder "C:\Doc" and path "C:\Doc\a\b\f.pdf" give temp "a\b\f.pdf". A
                ' path outside the folder, "C:\Doc2\f.pdf" too, is stored whole as the name, with
                ' an empty subfolder.
                If LCase(Mid(strPercorsoFile, 1, Len(strCartella) + 1)) = LCase(strCartella & "\") Then
                    temp = Mid(strPercorsoFile, Len(strCartella) + 2)
                    ' Splits at the last backslash by reversing the string. From "a\b\f.pdf" the
                    ' name is "f.pdf" and the subfolder "a\b". With no backslash the file sits
                    ' directly in the folder and the subfolder stays empty.
                    If InStr(1, temp, "\", CompareMethod.Binary) <> 0 Then
                        strNomeFile = StrReverse(Mid(StrReverse(temp), 1, InStr(1, StrReverse(temp), "\", CompareMethod.Binary) - 1))
                        strPercorsoFile1 = StrReverse(Mid(StrReverse(temp), InStr(1, StrReverse(temp), "\", CompareMethod.Binary) + 1))
                    Else
                        strNomeFile = temp
                    End If
                Else
                    strNomeFile = strPercorsoFile
                End If

                ' Without overwrite, a new record is saved unconditionally. With overwrite, a
                ' record matching the same keys and file name is looked up first.
                If bSovrascrivi = False Then
                    oCldComm.SalvaAllole(strDitta, strTipo, lCodice, strStrcod, strTipodoc, nAnnoDoc, strSerieDoc, lNumdoc, lRigadoc, lCommeca, lLotto, strMatric, strDescr, strPercorsoFile1, strNomeFile, strTipork, lControp, lCodlead, lCodoppo, lCodchia, lNumcontr)
                Else
                    Dim nProgr As Integer
                    oCldComm.GetAllole(strDitta, strTipo, strTipork, strNomeFile, strStrcod, lCodice, lCommeca, lLotto, strTipodoc, nAnnoDoc, strSerieDoc, lNumdoc, strMatric, lRigadoc, lCodlead, dsAlleg)

                    ' bRet tells SovrascriviAllole whether a record exists. When none does, nProgr
                    ' keeps its default 0; otherwise it is taken from the first matching row.
                    If dsAlleg.Tables("ALLOLE").Rows.Count = 0 Then
                        bRet = False
                    Else
                        bRet = True
                        nProgr = NTSCInt(dsAlleg.Tables("ALLOLE").Rows(0).Item("ao_progress"))
                    End If

                    oCldComm.SovrascriviAllole(strDitta, bRet, strTipo, lCodice, strStrcod, strTipodoc, nAnnoDoc, strSerieDoc, lNumdoc, lRigadoc, lCommeca, lLotto, strMatric, strDescr, strPercorsoFile1, strNomeFile, strTipork, lControp, lCodlead, lCodoppo, lCodchia, lNumcontr, nProgr)
                End If

                ' Both branches return True once the data call completes, whether or not an
                ' existing record was found.
                Return True
            End If
        Catch Err As Exception
            Throw New NTSException(SytaVan.CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
End Class
