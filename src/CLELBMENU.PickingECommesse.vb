' Writes a picking file of barcode lines into a server folder and generates job (commessa) numbers
' from order data. GetAscServDir derives an "Asc\" folder from the parent of the last backslash in
' oApp.RptDir. GetPikDir reads the "PikDir" setting and falls back to that folder, and
' CreaPickingGetAllBarcode builds its file path on top of it. GeneraNumCommeca reads company
' settings to pick a numbering scheme, validates the order data, builds the number, inserts
' COMMESS and, for scheme 3, SUBCOMM rows, and can create a budget.
Option Strict Off
Option Explicit On

Imports System
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.Common

Partial Public Class CLELBMENU
	Inherits SytaVan.CLE__BASN
	
	''' <summary>
	''' Returns True once every barcode row is written. It returns False when the barcode query
	''' fails, or when an error is reported through a remote event instead of being thrown, because
	''' the Catch branch then falls through to the Boolean default.
	''' </summary>
	Public Overridable Function CreaPickingGetAllBarcode(ByVal strCaller As String, ByVal strDitta As String, ByVal lIdpick As Integer) As Boolean
		Dim dtbBarcode As DataTable = New DataTable
		Dim oRowBarc As DataRow
		
		Dim strPathPikFile As String
		Dim strMyLine As String = ""
		Dim Writer As IO.StreamWriter = Nothing
		
		strPathPikFile = ""
		
		Try
			
			' For lIdpick = 42 the name is "PIK000000042.PIK". It is appended directly to
			' GetPikDir, so that directory string must already end with a separator, as the
			' GetAscServDir fallback does.
			strPathPikFile = Me.GetPikDir() & "PIK" & lIdpick.ToString("000000000") & ".PIK"
			' Append mode: calling again with the same pick id adds lines to the existing file
			' instead of replacing it.
			Writer = New IO.StreamWriter(strPathPikFile, True)
			
			If oCldComm.CreaPickingGetAllBarcode(strDitta, lIdpick, dtbBarcode) = False Then
				Return False
			End If
			
			For Each oRowBarc In dtbBarcode.Rows
				' Record type "3" with pipe-separated fields: company, barcode, article, phase,
				' unit and quantity. The decimal point in the quantity text is replaced, so 2.5 is
				' written as "2,5".
				strMyLine = "3|" & _
							strDitta & "|" & _
							NTSCStr(oRowBarc("bc_code")) & "|" & _
							NTSCStr(oRowBarc("bc_codart")) & "|" & _
							CStr(oRowBarc("bc_fase")) & "|" & _
							NTSCStr(oRowBarc("bc_unmis")) & "|" & _
							Replace(NTSCDec(oRowBarc("bc_quant")).ToString, ".", ",")
				Writer.WriteLine(strMyLine)
			Next
			
			dtbBarcode.Clear()
			' Finally closes the writer again; a second Close on an already closed StreamWriter
			' has no effect.
			Writer.Close()
			Return True
			
		Catch Err As Exception
			' GestErrorCallThrow decides whether the error is rethrown as NTSException or only
			' reported to the caller through a remote event.
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
			
		Finally
			If Writer IsNot Nothing Then Writer.Close()
			dtbBarcode.Clear()
		End Try
		
	End Function
	
	Public Overridable Function GetAscServDir() As String
		Dim nPos As Integer
		Dim strAscDir As String = ""
		
		Try
			' A RptDir without any backslash cannot yield a parent folder, so an event is raised
			' and the empty string is returned.
			If InStr(1, oApp.RptDir, "\") = 0 Then
				Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128655267064531250, "Non è stato possibile determinare la directory ASC sul server (nel reg. di windows la RptDir non ha nel percorso una '\')")))
				Return ""
			End If
			
			nPos = 0
			' Leaves nPos on the last backslash. "C:\App\Rpt" gives 7 and "C:\App\Asc\";
			' "C:\App\Rpt\" gives 11 and "C:\App\Rpt\Asc\".
			Do While InStr(nPos + 1, oApp.RptDir, "\") > 0
				nPos = InStr(nPos + 1, oApp.RptDir, "\")
			Loop
			
			strAscDir = Left(oApp.RptDir, nPos) & "Asc\"
			' A folder that does not exist is reported and yields "", so callers building paths on
			' it get a relative file name.
			If Not IO.Directory.Exists(strAscDir) Then
				Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128655267828125000, "Directory ASC sul server (|" & strAscDir & "|) non corretta")))
				Return ""
			End If
			
			Return strAscDir
			
		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				Return ""
			End If
		End Try
	End Function
	
	Public Overridable Function GetPikDir() As String
		
		Try
			' GetAscServDir is passed as both default values, so it runs twice and any
			' missing-folder event can be raised twice.
			GetPikDir = ocldBase.GetSettingBus("OPZIONI", ".", ".", "PikDir", Me.GetAscServDir(), ".", Me.GetAscServDir())
		Catch err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(err, Me, "", oApp.InfoError, "", False))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(err, Me, "", oApp.InfoError, "", False)))
				Return ""
			End If
		End Try
		
	End Function
	
	''' <summary>
	''' Returns the generated number and sets strDescrOut, strRetSubcommeca and strError through
	''' ByRef. Validation failures return 0 with strError set. Write failures in
	''' ScriviTabellaSemplice return 0 without setting strError.
	''' </summary>
	Public Overridable Function GeneraNumCommeca(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByVal nCodtpbf As Integer, ByVal lConto As Integer, ByVal strCodart As String, ByVal strDescr As String, ByVal strDesint As String, ByVal strNote As String, ByVal strDatord As String, ByRef strRetSubcommeca As String, ByVal strTipoDocOrd As String, ByRef strDescrOut As String, ByRef strError As String) As Integer
		
		Dim strApp1 As String = ""
		Dim strApp2 As String
		Dim strApp3 As String
		Dim strApp4 As String
		Dim strApp5 As String
		Dim strApp6 As String
		Dim lProgr As Integer
		Dim dttTmp As New DataTable
		Dim strGenDoc As String
		Dim strTipoGenNumCommeca As String
		Dim strTipoGenNumCommeca2 As String
		
		Dim strControllo As String
		Dim lCodice_fin As Integer
		Dim lProgr_fin As Integer
		Dim lSecolo As Integer
		Dim lAnno_fin As Integer
		Dim lSerie_fin As Integer
		Dim strGruppo As String
		Dim strNumcomm As String
		Dim strGeneraBudget As String
		
		Dim ds As DataSet
		
		strTipoGenNumCommeca2 = ""
		strControllo = ""
		ds = New DataSet
		
		Try
			Dim strValRet As String
			
			strError = ""
			
			GeneraNumCommeca = 0
			strApp2 = strDescr
			If strApp2 = "" Then strApp2 = " "
			' Picks the program key used to read settings and prefixes the description. For "L"
			' the list number is lNumord*100+lRiga, so order 12, row 3 gives 1203.
			Select Case strTipoDocOrd
				Case "O"
					strGenDoc = "BSORGSOR"
					strDescr = "Ordine n° " & lNumord & " del " & strDatord & " " & strDescr
				Case "L"
					strGenDoc = "BSDBLPRO"
					strDescr = "Lista prod.progr. " & lNumord * 100 + lRiga & " del " & strDatord & " " & strDescr
				Case "C3"
					strGenDoc = "BSCSGSER"
					strDescr = "Chiamata n. " & lNumord & " del " & strDatord
				Case Else
					strGenDoc = "BSVEBOLL"
					strDescr = "Documento n° " & lNumord & " del " & strDatord & " " & strDescr
			End Select
			
			strRetSubcommeca = " "
			strApp3 = " "
			strApp4 = " "
			strApp6 = " "
			strApp5 = " "
			
			'SettingBusDitt
			Select Case strTipoDocOrd
				' "L" forces scheme 2 and "C"/"C3" force scheme 4. Other types read the scheme
				' from settings, defaulting to "1". "C" still reads its budget option under the
				' BSVEBOLL key.
				Case "L"
					strTipoGenNumCommeca = "2"
				Case "C", "C3"
					strTipoGenNumCommeca = "4"
				Case Else
					strTipoGenNumCommeca = oCldComm.GetSettingBusDitt(strDitta, strGenDoc, "OPZIONI", ".", "TipoGenNumCommeca", "1", " ", "1")
			End Select
			
			strGeneraBudget = oCldComm.GetSettingBusDitt(strDitta, strGenDoc, "OPZIONI", ".", "GenBudgetGenNumCommeca", "-1", " ", "-1")
			
			' Scheme 2 has a sub-variant, read only here and defaulting to "0"; the code handles
			' "-1", "0" and "1".
			If strTipoGenNumCommeca = "2" Then
				strTipoGenNumCommeca2 = oCldComm.GetSettingBusDitt(strDitta, strGenDoc, "OPZIONI", ".", "TipoGenNumCommeca2New", "0", " ", "0")
			End If
			
			' Controlli di congruenza dati numerici
			
			If lRiga > 99 And strTipoGenNumCommeca > "1" And strTipoGenNumCommeca < "4" Then
				If Not (strTipoGenNumCommeca = "2" And strTipoGenNumCommeca2 = "1") Then
					strError = oApp.Tr(Me, 128552353215440000, "Non consentita numero riga superiore a 99 con questo tipo di gen. commessa!")
					GeneraNumCommeca = 0
					Exit Function
				End If
				
				If lRiga > 999 Then
					strError = oApp.Tr(Me, 128552353215440001, "Non consentita numero riga superiore a 999 con questo tipo di gen. commessa!")
					GeneraNumCommeca = 0
					Exit Function
				End If
			End If
			
			' lProgr_fin keeps the last two digits of the row (205 gives 5), or the last three for
			' scheme 2 variant 1.
			If strTipoGenNumCommeca <> "2" Or (strTipoGenNumCommeca = "2" And strTipoGenNumCommeca2 <> "1") Then
				lProgr_fin = NTSCInt(Int((lRiga / 100)))
				lProgr_fin = lRiga - lProgr_fin * 100
			Else
				lProgr_fin = NTSCInt(Int((lRiga / 1000)))
				lProgr_fin = lRiga - lProgr_fin * 1000
			End If
			
			' Two-digit year: 2024 gives lSecolo 20 and lAnno_fin 24.
			lSecolo = NTSCInt(Int((nAnno / 100)))
			lAnno_fin = nAnno - lSecolo * 100
			
			' Series code: a digit maps to its value ("3" gives 3), a letter to its alphabet
			' position ("A" gives 1), and a blank to 0. Variant -1 accepts only codes below 74, up
			' to "I". Variant 1 leaves it at 0 because its formula has no series part.
			If strTipoGenNumCommeca <> "2" Or (strTipoGenNumCommeca = "2" And strTipoGenNumCommeca2 = "0") Then
				If strSerie = " " Then
					lSerie_fin = 0
				Else
					lSerie_fin = NTSCInt(IIf(IsNumeric(strSerie), Asc(strSerie) - 48, Asc(strSerie) - 64))
				End If
			Else
				If strTipoGenNumCommeca2 = "-1" Then
					If strSerie = " " Then
						lSerie_fin = 0
					ElseIf Asc(strSerie) < 74 Then
						lSerie_fin = NTSCInt(IIf(IsNumeric(strSerie), Asc(strSerie) - 48, Asc(strSerie) - 64))
					Else
						strError = oApp.Tr(Me, 128552352843224000, "Non consentita serie superiore a I con questo tipo di gen. commessa!")
						
						GeneraNumCommeca = 0
						Exit Function
					End If
				End If
			End If
			
			' The order-number limits keep each field inside its decimal slot. Lists skip them
			' because their number is built differently.
			If strTipoDocOrd <> "L" Then
				If lNumord > 999 And strTipoGenNumCommeca = "2" And strTipoGenNumCommeca2 = "0" Then
					strError = oApp.Tr(Me, 128552352154016000, "Non consentito numero ordine superiore a 999 con questo tipo di gen. commessa !!!")
					GeneraNumCommeca = 0
					Exit Function
				End If
				
				If lNumord > 9999 And strTipoGenNumCommeca = "2" And strTipoGenNumCommeca2 <> "0" Then
					strError = oApp.Tr(Me, 128552352456968000, "Non consentito numero ordine superiore a 9999 con questo tipo di gen. commessa !!!")
					GeneraNumCommeca = 0
					Exit Function
				End If
				
				If lNumord > 99999 And (strTipoGenNumCommeca = "1" Or strTipoGenNumCommeca = "3") Then
					strError = oApp.Tr(Me, 128552352602828000, "Non consentito numero ordine superiore a 99999 con questo tipo di gen. commessa !!!")
					GeneraNumCommeca = 0
					Exit Function
				End If
				
			End If
			
			Select Case strTipoGenNumCommeca
				
				
				Case "1" '(Anno(2)+Serie(1)+NumOrdine(5))----------------------------------------------
					
					' Year 24, series 1, order 123 gives 240100123.
					lProgr = lAnno_fin * 10000000 + lSerie_fin * 100000 + lNumord
					strApp1 = strDescr & " " & strDesint & " " & strNote
					
				Case "2" '(Anno(2)+Serie(1)+NumOrdine(5)+Progr.Riga(2)) -------------------------------
					
					' Variant -1: series 2, order 1234, row 5 gives 242123405. Variant 0: series
					' 1, order 456, row 7 gives 240145607. Variant 1: order 1234, row 56 gives
					' 241234056.
					If strTipoGenNumCommeca2 = "-1" Then lProgr = lAnno_fin * 10000000 + lSerie_fin * 1000000 + lNumord * 100 + lProgr_fin
					If strTipoGenNumCommeca2 = "0" Then lProgr = lAnno_fin * 10000000 + lSerie_fin * 100000 + lNumord * 100 + lProgr_fin
					If strTipoGenNumCommeca2 = "1" Then lProgr = lAnno_fin * 10000000 + lNumord * 1000 + lProgr_fin
					
					strApp1 = strDescr
					If strTipoDocOrd <> "L" Then
						strApp1 = strApp1 & " Riga:" & lRiga
					End If
					strApp1 = strApp1 & " " & strDesint & " " & strNote
				Case "3" '(Anno(2)+Serie(1)+NumOrdine(5)+Progr.Riga alfanumerico(2) alfanumerico)
					
					lProgr = lAnno_fin * 10000000 + lSerie_fin * 100000 + lNumord
					strApp1 = strDescr & " Riga:" & lRiga & " " & strDesint & " " & strNote
					' Row 7 becomes subcommessa code "07". Rows above 99 were rejected for this
					' scheme, so the code is at most two digits.
					strApp5 = lRiga.ToString.PadLeft(2, "0"c).Substring(0, 2)
					
				Case "4"
					' Reads the "CO" counter and then advances it. A non-empty strControllo from
					' AggNuma is treated as failure.
					lCodice_fin = oCldComm.LegNuma(strDitta, "CO", "", 0, True)
					lCodice_fin = oCldComm.AggNuma(strDitta, "CO", "", 0, lCodice_fin, True, False, strControllo, Nothing)
					If strControllo <> "" Then
						strError = strControllo
						GeneraNumCommeca = 0
						Exit Function
					Else
						lProgr = lCodice_fin
					End If
					
					strApp1 = strDescr
					If strTipoDocOrd <> "L" And strTipoDocOrd <> "C3" Then
						strApp1 = strApp1 & " Riga:" & lRiga
					End If
					strApp1 = strApp1 & " " & strDesint & " " & strNote
				Case "5"
					
					strValRet = ""
					oCldComm.ValCodiceDb(strCodart, strDitta, "ARTICO", "S", strValRet, dttTmp, "", "", "")
					If dttTmp.Rows.Count = 0 Then
						strError = oApp.Tr(Me, 128552411932234500, "GeneraNumCommeca: articolo |" & strCodart & "| inesistente")
						GeneraNumCommeca = 0
						Exit Function
					Else
						' The article group is padded to two characters and the counter to seven,
						' so group "3" with counter 456 gives "030000456", read as 30000456.
						strGruppo = dttTmp.Rows(0).Item("ar_gruppo").ToString.PadLeft(2, "0"c).Substring(0, 2)
					End If
					dttTmp.Clear()
					
					lCodice_fin = oCldComm.LegNuma(strDitta, "CO", "", 0, True)
					lCodice_fin = oCldComm.AggNuma(strDitta, "CO", "", 0, lCodice_fin, True, False, strControllo, Nothing)
					If strControllo <> "" Then
						strError = strControllo
						GeneraNumCommeca = 0
						Exit Function
					ElseIf lCodice_fin > 9999999 Then
						strError = oApp.Tr(Me, 128552371205076000, "Non consentito numero commessa superiore a 9999999 con questo tipo di generazione commessa!")
						GeneraNumCommeca = 0
						Exit Function
					Else
						strNumcomm = lCodice_fin.ToString.PadLeft(7, "0"c).Substring(0, 7)
						lProgr = NTSCInt(strGruppo & strNumcomm)
					End If
					
					strApp1 = strDescr
					If strTipoDocOrd <> "L" And strTipoDocOrd <> "C3" Then
						strApp1 = strApp1 & " Riga:" & lRiga
					End If
					strApp1 = strApp1 & " " & strDesint & " " & strNote
			End Select
			
			
			' The description is split across columns: characters 1–40 go to co_descr1, 41–80 to
			' co_descr2 and the rest to co_note. A 95-character text splits 40/40/15.
			If Len(strApp1) > 40 Then
				strApp3 = Left(strApp1, 40)
			Else
				strApp3 = Left(strApp1, Len(strApp1))
			End If
			
			If Len(strApp1) > 40 Then
				strApp4 = Mid(strApp1, 41, 40)
				If Len(strApp1) > 80 Then
					strApp6 = Mid(strApp1, 81, Len(strApp1) - 80)
				End If
			End If
			
			' Inserimento nuovo record
			strValRet = ""
			' If the number already exists, no COMMESS row is written and the existing number is
			' reused. Schemes 1 and 3 share one number across all rows of an order, so only the
			' other schemes set strError, and execution still continues.
			oCldComm.ValCodiceDb(lProgr.ToString, strDitta, "COMMESS", "N", strValRet, dttTmp, "", "", "")
			If dttTmp.Rows.Count > 0 Then
				dttTmp.Clear()
				If strTipoGenNumCommeca <> "3" And strTipoGenNumCommeca <> "1" Then
					strError = oApp.Tr(Me, 128552414998292500, "La commessa n°|" & lProgr.ToString & "| è già presente in archivio.")
				End If
				
				strDescrOut = strApp3
				strRetSubcommeca = " "
			Else
				' The empty query result is reused as the insert table after its default values
				' are loaded from the database.
				ds.Tables.Add(dttTmp)
				dttTmp.TableName = "COMMESS"
				oCldComm.SetTableDefaultValueFromDB("COMMESS", ds)
				
				dttTmp.Rows.Add(dttTmp.NewRow)
				With dttTmp.Rows(0)
					.Item("codditt") = strDitta
					.Item("co_comme") = lProgr
					.Item("co_conto") = lConto
					.Item("co_descr1") = strApp3
					.Item("co_descr2") = strApp4
					.Item("co_dtaper") = NTSCDate(strDatord)
					.Item("co_dtagg") = NTSCDate(Date.Now.ToShortDateString)
					.Item("co_dtchiu") = IntSetDate("31/12/2099")
					.Item("co_dtscad") = IntSetDate("31/12/2099")
					.Item("co_note") = strApp6
					' Order link fields are set only for types "R" and "V". Schemes 1 and 3 store
					' row 0 because their number covers the whole order.
					If strTipork = "R" Or strTipork = "V" Then
						.Item("co_tipork") = strTipork
						.Item("co_anno") = nAnno
						.Item("co_serie") = strSerie
						.Item("co_numord") = lNumord
						.Item("co_riga") = NTSCInt(IIf((strTipoGenNumCommeca = "3" Or strTipoGenNumCommeca = "1"), 0, lRiga))
					End If
					.Item("co_listmat") = 1
				End With
				
				If Not oCldComm.ScriviTabellaSemplice(strDitta, "COMMESS", dttTmp, "", "", "") Then
					GeneraNumCommeca = 0
					Exit Function
				End If
			End If
			
			' Scheme 3 also needs a subcommessa keyed by the two-character row code. A duplicate
			' returns the number with strError set and skips the budget step.
			If strTipoGenNumCommeca = "3" And lRiga > 0 Then
				
				strValRet = ""
				oCldComm.ValCodiceDb(strApp5, strDitta, "SUBCOMM", "S", strValRet, dttTmp, lProgr.ToString, "", "")
				If dttTmp.Rows.Count > 0 Then
					dttTmp.Clear()
					strError = oApp.Tr(Me, 128552414998292501, "La sottocommessa '|" & strApp5 & "|' è già presente in archivio.")
					
					strDescrOut = strApp3
					strRetSubcommeca = strApp5
					GeneraNumCommeca = lProgr
					Exit Function
				End If
				
				' Clears the DataSet so dttTmp can be re-registered under the SUBCOMM name with
				' that table's defaults.
				ds.Tables.Clear()
				ds.Tables.Add(dttTmp)
				dttTmp.TableName = "SUBCOMM"
				oCldComm.SetTableDefaultValueFromDB("SUBCOMM", ds)
				
				dttTmp.Rows.Add(dttTmp.NewRow)
				With dttTmp.Rows(0)
					.Item("codditt") = strDitta
					.Item("sco_commeca") = lProgr
					.Item("sco_subcommeca") = strApp5
					.Item("sco_descr") = strCodart
					.Item("sco_note") = strApp2
					
					' Unlike COMMESS, the order link here is filled only for type "R".
					If strTipork = "R" Then
						.Item("sco_tipork") = strTipork
						.Item("sco_anno") = nAnno
						.Item("sco_serie") = strSerie
						.Item("sco_numord") = lNumord
						.Item("sco_riga") = lRiga
					End If
				End With
				
				If Not oCldComm.ScriviTabellaSemplice(strDitta, "SUBCOMM", dttTmp, "", "", "") Then
					GeneraNumCommeca = 0
					Exit Function
				End If
				
				strRetSubcommeca = strApp5
				
			End If
			
			' The budget option defaults to "-1", which enables it.
			If strGeneraBudget = "-1" Then
				oCldComm.GeneraNumcommeca_CreaBudget(strDitta, lProgr)
			End If
			
			strDescrOut = strApp3
			
			Return lProgr
			
		Catch err As Exception
			' Unlike the other methods, errors here are always rethrown rather than reported
			' through a remote event.
			Throw New NTSException(GestError(err, Me, "", oApp.InfoError, "", False))
		End Try
	End Function
	
End Class
