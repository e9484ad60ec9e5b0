' Backs the menu with three services: an alert popup, the scenario table, and the datawarehouse
' statistics query. For the popup it loads an external entity, drives it entirely through
' reflection, and relays that entity's events back through this object. The scenario part fills
' TABSCEN from the active scenarios when the table is empty. The statistics path, LeggiStatistica,
' runs in a fixed order: it checks the essential parameters in dttPar, copies the definition
' tables into dsAggiorna, fills default parameters from those tables, then asks oCldComm to build
' the query. Nearly every method delegates to oCldComm and shares one error pattern, which either
' throws through GestError or raises a remote event, as GestErrorCallThrow decides.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Reflection
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP


Partial Public Class CLELBMENU
	Inherits CLE__BASN

	''' <summary>
	''' Loads the BE__SIAL entity and hooks its RemoteEvent to GestisciEventiEntitySial. It
	''' initialises the entity, hands it this object's oMenu, then returns the Boolean from the
	''' entity's own VisualizzaPopup. The handler is attached before Init, so anything the entity
	''' raises during Init or the popup is already relayed.
	''' </summary>
	Public Overridable Function VisualizzaPopup(ByVal strNomePc As String, ByVal strCodditt As String, ByVal lIdAlert As Integer, ByVal strDataOra As String, ByVal strMitt As String, ByVal strDesAlert As String, ByVal strTesto As String) As Boolean
		Dim oEntityObject As Object = Nothing
		Dim bEntInit As Boolean = False
		Dim oAddHandler As System.Reflection.MethodInfo = Nothing
		Dim oEvento As System.Reflection.EventInfo = Nothing
		Dim oMemberInfo As System.Reflection.MemberInfo = Nothing
		Dim oDelegate As [Delegate] = Nothing
		Try
			Dim oMethodInfo As System.Reflection.MethodInfo
			Dim strErr As String = ""

			' When loading fails, strErr holds the loader's message, which is shown between pipe
			' characters inside the exception text.
			If NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BELBMENU", "BE__SIAL", oEntityObject, strErr, False, "", "") = False Then
				Throw New NTSException(oApp.Tr(Me, 128939609643700729, "ERRORE in fase di creazione Entity:" & vbCrLf & "|" & strErr & "|"))
			End If

			' The lookup is by name, so the handler must stay Public with a signature matching the
			' event's delegate type, or CreateDelegate throws.
			oAddHandler = Me.GetType().GetMethod("GestisciEventiEntitySial")
			oEvento = oEntityObject.GetType().GetEvent("RemoteEvent")
			oDelegate = [Delegate].CreateDelegate(oEvento.EventHandlerType, Me, oAddHandler)
			oEvento.AddEventHandler(oEntityObject, oDelegate)

			' Set only once the handler is attached, so the Finally block detaches only a handler
			' that was really added.
			bEntInit = True

			' The Init arguments are positional: app, script, this object as the caller, then "",
			' False, "", "". Their order must match Init's parameter list, because Invoke binds by
			' position.
			Dim param(6) As Object
			param(0) = oApp : param(1) = oScript : param(2) = Me : param(3) = ""
			param(4) = False : param(5) = "" : param(6) = "" : oMethodInfo = oEntityObject.GetType().GetMethod("Init")
			' A failed Init returns False without showing the popup; the Finally block still
			' detaches the handler.
			If CBool(oMethodInfo.Invoke(oEntityObject, param)) = False Then Return False

			' Takes the first member named oMenu and casts it to FieldInfo, so on the entity oMenu
			' must be a field, not a property.
			oMemberInfo = oEntityObject.GetType().GetMember("oMenu")(0)
			CType(oMemberInfo, FieldInfo).SetValue(oEntityObject, oMenu, BindingFlags.Default, Nothing, Nothing)

			' The seven popup values are passed in the same order as this method's parameters,
			' with lIdAlert boxed as Integer.
			Dim param1(6) As Object
			param1(0) = strNomePc
			param1(1) = strCodditt
			param1(2) = lIdAlert
			param1(3) = strDataOra
			param1(4) = strMitt
			param1(5) = strDesAlert
			param1(6) = strTesto
			oMethodInfo = oEntityObject.GetType().GetMethod("VisualizzaPopup")
			Return CBool(oMethodInfo.Invoke(oEntityObject, param1))


		Catch Err As Exception
			' Exceptions thrown inside the invoked entity methods reach this point wrapped by
			' reflection in a TargetInvocationException before GestError handles them.
			Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))

		Finally
			If bEntInit Then oEvento.RemoveEventHandler(oEntityObject, oDelegate)
			oEntityObject = Nothing
		End Try
	End Function

	''' <summary>
	''' Relays an event raised by the entity. Under a standard program type the message is either
	''' thrown or forwarded with ThrowRemoteEvent to this object's own listeners. Under any other
	''' type it is always thrown. A throw inside the Try lands in this method's own Catch, so it
	''' leaves wrapped by GestError or is raised as an event.
	''' </summary>
	Public Overridable Sub GestisciEventiEntitySial(ByVal sender As Object, ByRef e As NTSEventArgs)
		Try
			If oApp.TipoProgramma = CLE__APP.TIPOPROGR.TP_STANDARD Then
				If GestErrorCallThrow() Then
					Throw New NTSException(e.Message)
				Else
					ThrowRemoteEvent(e)
				End If
			Else
				Throw New NTSException(e.Message)
			End If
		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub


	''' <summary>
	''' Reads TABSCEN for the current company into dsTabScen; when it is empty, the table is created
	''' and read again. Returns True on success. When the error is raised as an event instead of
	''' thrown, the function ends without a Return and so yields False.
	''' </summary>
	Public Overridable Function CheckTabscen(ByRef dsTabScen As DataSet) As Boolean
		'*----------------------------------------------
		'* Procedure: CheckTabscen
		'* Data: 06/07/2006
		'*----------------------------------------------
		'*
		'* Descrizione:
		'* Cerca tutti gli scenari attivi e riempie la
		'* tabella scenari
		'----------------------------------------------*

		Try
			'Leggiamo la TABSCEN se e` popolata erroniamente in SKF

			oCldComm.LeggiTabellaSemplice(strDittaCorrente, "TABSCEN", dsTabScen)
			'Se la TABSCEN non e` popolata la riempi e rileggi
			If dsTabScen.Tables("TABSCEN").Rows.Count = 0 Then
				' CreaTabscen's result is not checked; if there are no scenarios to insert, the
				' second read is still empty and the method still returns True.
				CreaTabscen()
				oCldComm.LeggiTabellaSemplice(strDittaCorrente, "TABSCEN", dsTabScen)
			End If

			Return (True)

		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
		End Try

	End Function

	''' <summary>
	''' Inserts one TABSCEN row for each TABDIME row returned by GetScenari, using the scenario
	''' number as text plus its standard description. For example, scenario 4 inserts ("4", "CRM
	''' Attività"), while a number without a standard description is inserted with "".
	''' </summary>
	Public Overridable Function CreaTabscen() As Boolean
		'*----------------------------------------------
		'* Procedure: CreaTabscen
		'* Data: 06/07/2006
		'*----------------------------------------------
		'*
		'* Descrizione:
		'* Cerca tutti gli scenari attivi e riempie la
		'* tabella scenari
		'----------------------------------------------*

		Dim ds As DataSet = Nothing
		Dim k As Integer, ns As Integer

		Try

			'Leggiamo gli scenari attivi per scorrerli tutti
			oCldComm.GetScenari(ds)

			For k = 0 To ds.Tables("TABDIME").Rows.Count - 1

				' NTSCInt converts the scenario column, so the value passed to DescScenariStandard
				' is always an Integer.
				ns = NTSCInt(ds.Tables("TABDIME").Rows(k).Item("scenario"))
				oCldComm.InsertTabscen(NTSCStr(ns), DescScenariStandard(ns))
			Next

			Return (True)

		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
		End Try

	End Function


	Public Overridable Function DescScenariStandard(ByVal nScenario As Integer) As String
		'*----------------------------------------------
		'* Procedure: DescScenariStandard
		'* Data: 06/07/2006
		'*----------------------------------------------
		'*
		'* Descrizione:
		'* Ritorna la descrizione degli scenari standard
		'* 
		'* 1 - Ciclo attivo/passivo
		'* 2 - Crm Leads
		'* 3 - Crm Opportunita`
		'* 4 - Crm Attivita`
		'* 5 - Crm Offerte
		'* 7 - Contab. analitica
		'* 8 - Contab. generale
		'* 9 - Customer Service
		'* 10 - Crm Offerte - Righe
		'* 11 - Scadenziario
		'----------------------------------------------*
		'* Eventuali aggiunte di scenari vanno inserite
		'* qui ed in FORSKF in fase di reimportazione 
		'* della sTabella (sTabella.vb)
		'----------------------------------------------*

		Try

			' Only the listed numbers have text. 6, zero, negative numbers and anything above 11
			' fall to Case Else and get "".
			Select Case nScenario
				Case 1
					Return ("Ciclo attivo/passivo")
				Case 2
					Return ("CRM Leads")
				Case 3
					Return ("CRM Opportunità")
				Case 4
					Return ("CRM Attività")
				Case 5
					Return ("CRM Offerte")
				Case 7
					Return ("Contabilità Analitica")
				Case 8
					Return ("Contab. generale")
				Case 9
					Return ("Customer Service")
				Case 10
					Return ("CRM Offerte - Righe")
				Case 11
					Return ("Scadenziario")
				Case Else
					Return ("")
			End Select

		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				DescScenariStandard = ""
			End If
		End Try
	End Function

	''' <summary>
	''' The order matters: the essential check needs only dttPar, the table load reads strDitta and
	''' lCoddwim from it, and the defaults read the TABDWIM row the load produced. The first step
	''' that returns False stops the chain, and dsDwarehe is filled only by the final CreaQuery.
	''' </summary>
	Public Overridable Function LeggiStatistica(ByRef dttPar As DataTable, ByRef dsDwarehe As DataSet) As Boolean
		Dim dsAggiorna As DataSet = Nothing

		Try
			' dsAggiorna is still Nothing here; the essential check does not touch it, and the
			' next step creates it.
			If PopoladttParEsenziali(dsAggiorna, dttPar) = False Then Return False
			If CaricaDatatableDatawarehouse(dsAggiorna, dttPar) = False Then Return False
			If PopoladttParDefault(dsAggiorna, dttPar) = False Then Return False
			Return oCldComm.CreaQuery(dsAggiorna, dsDwarehe, dttPar)

		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
		End Try


	End Function

	''' <summary>
	''' Straight pass-through to oCldComm for callers that already hold a loaded dsAggiorna.
	''' </summary>
	Public Overridable Function CreaQuery(ByVal dsAggiorna As DataSet, ByRef dsDwarehe As DataSet, ByRef dttPar As DataTable) As Boolean
		Try
			Return (oCldComm.CreaQuery(dsAggiorna, dsDwarehe, dttPar))

		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
		End Try

	End Function

	''' <summary>
	''' Returns "" when the error is raised as an event instead of thrown.
	''' </summary>
	Public Overridable Function Analisi(ByVal nTipoScenario As Integer) As String
		Try
			Return (oCldComm.Analisi(nTipoScenario))

		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				Return ("")
			End If
		End Try

	End Function
	''' <summary>
	''' strErrore is passed ByRef so that oCldComm's conversion message reaches the caller; an error
	''' raised as an event returns "".
	''' </summary>
	Public Overridable Function ConvertiInData(ByRef dttPar As DataTable, ByVal strData As String, ByRef strErrore As String) As String
		Try

			Return (oCldComm.ConvertiInData(dttPar, strData, strErrore))

		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				Return ("")
			End If
		End Try

	End Function

	''' <summary>
	''' Succeeds only when dttPar already holds both strDitta and lCoddwim; nothing is added, and
	''' dsAggiorna is not used.
	''' </summary>
	Public Overridable Function PopoladttParEsenziali(ByRef dsAggiorna As DataSet, ByRef dttPar As DataTable) As Boolean
		Try

			If oCldComm.ControllaPresenzadttPar(dttPar, "strDitta") = False Then
				Return (False)
			End If
			If oCldComm.ControllaPresenzadttPar(dttPar, "lCoddwim") = False Then
				Return (False)
			End If
			Return (True)

		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Function
	''' <summary>
	''' Adds only parameters that are missing, so values the caller supplied are kept, except for
	''' strAlimSolofsel and bGestAnaextC, which are set below. Defaults come from the first TABDWIM
	''' row in dsAggiorna, from GetSettingBus or from the current company, with flags stored as "-1"
	''' or "0".
	''' </summary>
	Public Overridable Function PopoladttParDefault(ByRef dsAggiorna As DataSet, ByRef dttPar As DataTable) As Boolean
		Try

			If oCldComm.ControllaPresenzadttPar(dttPar, "nTipoScenario") = False Then
				If Not dsAggiorna.Tables("TABDWIM") Is Nothing Then
					oCldComm.CreaRigadttPar(dttPar, "nTipoScenario", NTSCStr(dsAggiorna.Tables("TABDWIM").Rows(0).Item("tb_dwscenario")), "V")
				Else
					Return (False)
				End If
			End If

			' IIf(False, "-1", "0") always yields "0", so without a caller-supplied value the "0"
			' branch below is taken.
			If oCldComm.ControllaPresenzadttPar(dttPar, "bCellDblClick") = False Then
				'Personal Editon necessita la disabilitazione del doubleclick (per adesso)
				oCldComm.CreaRigadttPar(dttPar, "bCellDblClick", NTSCStr(IIf(False, "-1", "0")), "V")
			End If

			' On "0", strAlimSolofsel defaults to TABDWIM's tb_solofsel and bGestAnaextC is set to
			' "0". On any other value, strAlimSolofsel is forced to "N" even if the caller set it.
			If oCldComm.LeggidttPar(dttPar, "bCellDblClick") = "0" Then
				If oCldComm.ControllaPresenzadttPar(dttPar, "strAlimSolofsel") = False Then
					If Not dsAggiorna.Tables("TABDWIM") Is Nothing Then
						oCldComm.CreaRigadttPar(dttPar, "strAlimSolofsel", NTSCStr(dsAggiorna.Tables("TABDWIM").Rows(0).Item("tb_solofsel")), "V")
					Else
						Return (False)
					End If
				End If
				'Personal Edition - disabilita visione Allegati
				oCldComm.CreaRigadttPar(dttPar, "bGestAnaextC", NTSCStr(IIf(False, "-1", "0")), "V")
			Else
				'Su datawarehouse l'alimentazione va fatta di tutte le entita` (l'utente sceglie)
				oCldComm.CreaRigadttPar(dttPar, "strAlimSolofsel", "N", "V")
				'Se e` su un dettaglio l'elenco NON effettua il doppioclick, quindi NON VISUALIZZA via DLL l'allegato
				oCldComm.CreaRigadttPar(dttPar, "bGestAnaextC", "0", "V")
			End If

			' strSQLV further down copies strSQLH, so this default must run first; an absent
			' strSQLH makes strSQLV "" as well.
			If oCldComm.ControllaPresenzadttPar(dttPar, "strSQLH") = False Then
				oCldComm.CreaRigadttPar(dttPar, "strSQLH", "", "R")
			End If

			' Through LeggiStatistica these two parameters are already present, so these defaults
			' take effect only when the method is called on its own.
			If oCldComm.ControllaPresenzadttPar(dttPar, "strDitta") = False Then
				oCldComm.CreaRigadttPar(dttPar, "strDitta", strDittaCorrente, "V")
			End If

			If oCldComm.ControllaPresenzadttPar(dttPar, "lCoddwim") = False Then
				If Not dsAggiorna.Tables("TABDWIM") Is Nothing Then
					oCldComm.CreaRigadttPar(dttPar, "lCoddwim", NTSCStr(dsAggiorna.Tables("TABDWIM").Rows(0).Item("tb_coddwim")), "V")
				Else
					Return (False)
				End If
			End If

			If oCldComm.ControllaPresenzadttPar(dttPar, "strAlimSelwherem") = False Then
				If Not dsAggiorna.Tables("TABDWIM") Is Nothing Then
					oCldComm.CreaRigadttPar(dttPar, "strAlimSelwherem", NTSCStr(dsAggiorna.Tables("TABDWIM").Rows(0).Item("tb_selwherem")), "V")
				Else
					Return (False)
				End If
			End If

			If oCldComm.ControllaPresenzadttPar(dttPar, "strAlimMultid") = False Then
				If Not dsAggiorna.Tables("TABDWIM") Is Nothing Then
					oCldComm.CreaRigadttPar(dttPar, "strAlimMultid", NTSCStr(dsAggiorna.Tables("TABDWIM").Rows(0).Item("tb_multid")), "V")
				Else
					Return (False)
				End If
			End If

			' The setting is read with default "0"; CBool("0") is False, giving "0", while a
			' stored non-zero value gives "-1".
			If oCldComm.ControllaPresenzadttPar(dttPar, "bGestJoinMov") = False Then
				oCldComm.CreaRigadttPar(dttPar, "bGestJoinMov", NTSCStr(IIf(CBool(oCldComm.GetSettingBus("BSDWQVDA", "OPZIONI", ".", "GestJoinMov", "0", " ", "0")), "-1", "0")), "V")
			End If

			If oCldComm.ControllaPresenzadttPar(dttPar, "bLikeNonOttimistico") = False Then
				oCldComm.CreaRigadttPar(dttPar, "bLikeNonOttimistico", NTSCStr(IIf(CBool(oCldComm.GetSettingBus("BSDWQVDA", "OPZIONI", ".", "LikeNonOttimistico", "0", " ", "0")), "-1", "0")), "V")
			End If

			If oCldComm.ControllaPresenzadttPar(dttPar, "strSQLV") = False Then
				oCldComm.CreaRigadttPar(dttPar, "strSQLV", oCldComm.LeggidttPar(dttPar, "strSQLH"), "R")
			End If

			' Marks every row just added as unchanged, so later change tracking on dttPar starts
			' from this state.
			dttPar.AcceptChanges()
			Return (True)


		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
		End Try

	End Function
	''' <summary>
	''' Rebuilds dsAggiorna from scratch for the company and code in dttPar, adding TABDWIM,
	''' DWSELECT, DWFILT, DWCAMCAL and TABDIME. Each table is copied because a DataTable already in
	''' ds cannot be added to a second DataSet. The first loader that returns False stops the build,
	''' leaving dsAggiorna partly filled.
	''' </summary>
	Public Overridable Function CaricaDatatableDatawarehouse(ByRef dsAggiorna As DataSet, ByRef dttPar As DataTable) As Boolean

		Dim ds As DataSet = Nothing

		Try

			' The ByRef parameter is replaced, so a dataset the caller passed in is discarded, not
			' added to.
			dsAggiorna = Nothing
			dsAggiorna = New DataSet

			If GetTabdwim(oCldComm.LeggidttPar(dttPar, "strDitta"), NTSCInt(oCldComm.LeggidttPar(dttPar, "lCoddwim")), 0, False, ds) = False Then Return (False)
			dsAggiorna.Tables.Add(ds.Tables("TABDWIM").Copy)

			If GetDwselect(oCldComm.LeggidttPar(dttPar, "strDitta"), NTSCInt(oCldComm.LeggidttPar(dttPar, "lCoddwim")), ds) = False Then Return (False)
			dsAggiorna.Tables.Add(ds.Tables("DWSELECT").Copy)

			If CaricaFiltri(oCldComm.LeggidttPar(dttPar, "strDitta"), NTSCInt(oCldComm.LeggidttPar(dttPar, "lCoddwim")), ds) = False Then Return (False)
			dsAggiorna.Tables.Add(ds.Tables("DWFILT").Copy)

			If CaricaCalc(oCldComm.LeggidttPar(dttPar, "strDitta"), NTSCInt(oCldComm.LeggidttPar(dttPar, "lCoddwim")), ds) = False Then Return (False)
			dsAggiorna.Tables.Add(ds.Tables("DWCAMCAL").Copy)

			' The scenario comes from TABDWIM, so exactly one row is required; zero or several
			' rows return False before TABDIME is loaded.
			If dsAggiorna.Tables("TABDWIM").Rows.Count = 1 Then
				GetTabdime(NTSCInt(dsAggiorna.Tables("TABDWIM").Rows(0).Item("tb_dwscenario")), ds)
			Else
				Return (False)
			End If
			dsAggiorna.Tables.Add(ds.Tables("TABDIME").Copy)
			' Runs on the copy inside dsAggiorna, so the selection marks land in the tables that
			' CreaQuery receives.
			CaricaUpdateTabdime(dsAggiorna.Tables("TABDIME"), dsAggiorna.Tables("DWSELECT"))

			Return (True)

		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
		End Try

	End Function
	''' <summary>
	''' For each DWSELECT row, finds the TABDIME row with the same dimension code and copies the
	''' order, combo value and group to it, marking it "S". Only the first match is updated;
	''' unmatched DWSELECT rows are skipped, and TABDIME rows absent from DWSELECT keep their
	''' values.
	''' </summary>
	Public Overridable Function CaricaUpdateTabdime(ByRef dttTabdime As DataTable, ByRef dttDwselect As DataTable) As Boolean
		'*----------------------------------------------
		'* Procedure: CaricaUpdateTabdime
		'* Data: 13/08/2007
		'*----------------------------------------------
		'*
		'* Descrizione:
		'* Ricerca della paginazione delle selezioni Afrassico
		'----------------------------------------------*

		Dim drRigheDimensioni() As DataRow
		Dim i As Integer
		Dim dtrRigaDwselect As DataRow

		Try

			For i = 0 To dttDwselect.Rows.Count - 1
				dtrRigaDwselect = dttDwselect.Rows(i)
				' The filter is built without quotes, so ds_coddimd must be numeric. For example,
				' 12 gives "tb_coddimd = 12".
				drRigheDimensioni = dttTabdime.Select("tb_coddimd = " & NTSCStr(dtrRigaDwselect.Item("ds_coddimd")))
				If drRigheDimensioni.Length > 0 Then
					drRigheDimensioni(0).Item("xx_order") = NTSCStr(dtrRigaDwselect.Item("ds_order"))
					drRigheDimensioni(0).Item("xx_selez") = "S"
					drRigheDimensioni(0).Item("xx_valcombo") = NTSCStr(dtrRigaDwselect.Item("ds_valcombo"))
					drRigheDimensioni(0).Item("tb_gruppo") = NTSCStr(dtrRigaDwselect.Item("ds_gruppo"))
				End If
				dtrRigaDwselect = Nothing
			Next

			dttTabdime.AcceptChanges()
			Return (True)


		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				Return (False)
			End If
		End Try


	End Function

	''' <summary>
	''' With an empty DWSELVIS, every TABDIME row takes its default tb_visdim as xx_visdet.
	''' Otherwise only rows matched by dsv_coddimd take dsv_visdet, and the rest are left as they
	''' were.
	''' </summary>
	Public Overridable Function AggiornaTabdimeVisDet(ByRef dttTabdime As DataTable, ByRef dttDwselvis As DataTable) As Boolean

		Dim drRigheDimensioni() As DataRow
		Dim dtrRigaTabdime, dtrRigaDwselvis As DataRow
		Dim i As Integer

		Try

			If dttDwselvis.Rows.Count = 0 Then
				For Each dtrRigaTabdime In dttTabdime.Rows
					dtrRigaTabdime.Item("xx_visdet") = dtrRigaTabdime.Item("tb_visdim")
				Next
			Else
				For i = 0 To dttDwselvis.Rows.Count - 1
					dtrRigaDwselvis = dttDwselvis.Rows(i)
					drRigheDimensioni = dttTabdime.Select("tb_coddimd = " & NTSCStr(dtrRigaDwselvis.Item("dsv_coddimd")))
					If drRigheDimensioni.Length > 0 Then
						drRigheDimensioni(0).Item("xx_visdet") = NTSCStr(dtrRigaDwselvis.Item("dsv_visdet"))
					End If
					dtrRigaDwselvis = Nothing
				Next
			End If

			dttTabdime.AcceptChanges()
			Return (True)

		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
				Return (False)
			End If
		End Try


	End Function


	''' <summary>
	''' Returns True whatever oCldComm.GetTabdime puts in ds; only an exception changes the outcome.
	''' </summary>
	Public Overridable Function GetTabdime(ByVal nTipoScenario As Integer, ByRef ds As DataSet) As Boolean
		Try
			oCldComm.GetTabdime(nTipoScenario, ds)
			Return (True)

		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
		End Try

	End Function

End Class
