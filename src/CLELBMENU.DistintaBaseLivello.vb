' Explodes a bill of materials recursively for one parent article, or for one production phase of
' it, adding one row to dttFigliOut for each material child and one row to dttLavOut for each
' processing phase. Each call reads the parent's lead-time data from ARTICO or ARTFASI and asks
' oCldComm for the child and phase rows. For each child it computes the required quantity and a
' back-scheduled delivery date, and it inherits or resolves size and colour variants. A phantom
' child gets no row of its own: the method calls itself with nLiv + 1 and bFantasma True to
' explode that child's own children in place. The outermost call must pass nLiv 0, because it
' builds the dttFigliOut schema and stores root values in class fields that deeper calls read,
' while the ByRef tables, counters and strError are shared by every level.
Imports System.Reflection
Imports SytaVan.CLN__STD

Partial Public Class CLELBMENU
    Inherits CLE__BASN

	''' <summary>
	''' Returns True when the explosion finished, and False when a precondition failed or a lower
	''' level returned False; messages are added to strError rather than raised. Pass lCount = -1 on
	''' the outermost call to suppress the final 'no materials' warning; any other value is used as
	''' the running row count. Outside the custom-override branch, lRigaFigli, dCostoLav and
	''' lFaseSucc are never changed here; they are only stamped onto output rows and passed down.
	''' </summary>
	Public Overridable Function TrattaDbDoc_TrovaFiglieLav(ByRef dttFigliOut As DataTable,ByRef dttLavOut As DataTable,ByVal strTipoArtConf As String,ByVal bUsaFiltroCommessa as Boolean,ByVal bRiportaFasiFantasmi As Boolean,ByVal bUsaFiltroPadre As Boolean,ByVal strDitta As String,ByRef strError As String,ByVal strCodart As String,ByVal nFase As Integer,ByVal lRigaPadre As Integer,ByVal dtDatval As Date,ByVal lCommeca As Integer,ByVal strSubc As String,ByVal lCodClie As Integer,ByVal dtDatcons As Date,ByVal dQuant As Decimal,ByVal dColli As Decimal,ByVal lCodCena As Integer,ByVal strFamProd As String,ByVal nMagClav As Integer,ByRef lRigaFigli As Integer,ByRef dCostoLav As Decimal,ByVal strUmprz As String,ByVal strUnmis As String,ByVal strUmp As String,ByVal nLiv As Integer,ByRef lCount As Integer,ByRef lRow As Integer,ByRef lRowFase As Integer,ByRef lFaseSucc As Integer,ByVal bFantasma As Boolean, _
	ByVal strDescrTagliaRoot As String, _
	ByVal strDescrTagliaPadr As String, _
	ByVal nIndiceTagliaRoot As Integer, _
	ByVal nIndiceTagliaPadr As Integer, _
	ByVal strColoreRoot As String, _
	ByVal strColorePadr As String, _
	ByVal strVarianteTagliaPadr As String _
	) As Boolean

		' Reused for every ValCodiceDb lookup in this call, and emptied after each use and again
		' in Finally.
		Dim dttScratch as New DataTable
		Dim bEseguiCalcoloFigli As Boolean = False	' serve ad eseguire il calcolo dei figli
		Dim bPrimoCiclo As Boolean
		Dim rowFigli As DataRow
		' dQuantTot is the required quantity of the current child, and dColliFiglio is its
		' converted quantity, written by ConvQuantUM.
		Dim dQuantTot As Decimal, dColliPadre As Decimal, dColliFiglio As Decimal
		Dim dFcorrltPadre As Decimal
		Dim dPerqta As Decimal
		Dim dtDatConsFase as Date
		' Filled by the oCldComm child lookup: dttFigli holds the material children and
		' dttFigliFasi the processing phases of this parent. Both are local and are emptied in
		' Finally.
		Dim dttFigli As New DataTable
		Dim dttFigliFasi As New DataTable
		Dim lColliPadre As Integer
		Dim nRRFencePadre As Integer
		' Fence and lead-time factor of the parent's phase, used for every child when the ARTFASI
		' row was found.
		Dim nRRFenceFase As Integer = 0
		Dim dFcorrltFase As Decimal = 0
		Dim nRRFenceFiglio As Integer = 0
		Dim dFcorrltFiglio As Decimal = 0

		Dim strDescrTagliaFiglio As String
		Dim nIndiceTagliaFiglio As Integer
		Dim strColoreFiglio As String
		' Carries the size variant resolved for the current child, which becomes the phantom
		' recursion's parent variant.
		Dim strVarianteTagliaFiglio As String = ""

		Dim strCodicefigliFasi As String
		Dim strErrorConvQuUM As String = ""

		Dim bFiglioGestitoAfasi As Boolean = False

		Try
			Dim strGesVarRoot As String
			Dim oOut As Object = Nothing
			' Holds every parameter in declaration order. The indexes read back below (0, 1, 7,
			' 21, 22 and 27 to 30) are exactly the ByRef parameters, so adding or reordering a
			' parameter means updating both this list and those indexes.
			Dim oParam As New ArrayList(New Object() {dttFigliOut, dttLavOut, strTipoArtConf, bUsaFiltroCommessa, bRiportaFasiFantasmi, bUsaFiltroPadre, strDitta, strError, strCodart, nFase, lRigaPadre, dtDatval, lCommeca, strSubc, lCodClie, dtDatcons, dQuant, dColli, lCodCena, strFamProd, nMagClav, lRigaFigli, dCostoLav, strUmprz, strUnmis, strUmp, nLiv, lCount, lRow, lRowFase, lFaseSucc, bFantasma, strDescrTagliaRoot, strDescrTagliaPadr, nIndiceTagliaRoot, nIndiceTagliaPadr, strColoreRoot, strColorePadr, strVarianteTagliaPadr})
			' When a custom implementation handles the call, its outputs are copied back into the
			' ByRef parameters and its return value becomes this method's result, so the standard
			' body below is skipped.
			If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod, oParam, oOut) Then
				dttFigliOut = CType(oParam(0), DataTable)
				dttLavOut = CType(oParam(1), DataTable)
				strError = NTSCStr(oParam(7))
				lRigaFigli = NTSCInt(oParam(21))
				dCostoLav = NTSCDec(oParam(22))
				lCount = NTSCInt(oParam(27))
				lRow = NTSCInt(oParam(28))
				lRowFase = NTSCInt(oParam(29))
				lFaseSucc = NTSCInt(oParam(30))
				Return CBool(oOut)
			End If

			' Phase-based explosion requires at least one of two bits in the company's
			' extended-module mask; with neither bit set the call fails before any lookup.
			If nFase > 0 Then
				If (ModuliExtDittaDitt(strDitta) And 32768) <> 0 Or (ModuliExtDittaDitt(strDitta) And 2097152) <> 0 Then
				Else
					strError = strError & vbCrLf & oApp.Tr(Me, 128600634686562500, "Impossibile trattare articoli gestiti a fasi: modulo LOGISTICA ESTESA non presente in chiave di attivazione.")
					Return False
				End If
			End If

			' Depth guard: nLiv rises by one for each phantom level, so a bill that refers back to
			' itself stops at level 21 with False instead of recursing without end.
			If nLiv > 20 Then
				strError = strError & vbCrLf & oApp.Tr(Me, 128599852767500000, "Superati |" & CStr(20) & "| livelli di distinta! Probabile riferimento circolare. Controllare la distinta per il codice articolo padre |'" & strCodart.ToUpper & "'|.")
				Return False
			End If

			' -1 is the first-call sentinel. It is turned into 0 so the counter can be
			' incremented, and bPrimoCiclo remembers it for the final empty-bill check.
			If lCount = -1 Then
				bPrimoCiclo = True
				lCount = 0
			Else
				bPrimoCiclo = False
			End If

			' Defaults used when the article is not found: variant flag 'N', fence 0 and
			' per-quantity 1.
			strGesVarRoot = "N"
			nRRFencePadre = 0
			dPerqta = 1

			' The parent article's ar_rrfence and ar_fcorrlt become the parent lead time written
			' on phase rows, and ar_perqta becomes its per-quantity.
			oCldComm.ValCodiceDb(strCodart, strDitta, "ARTICO", "S", "", dttScratch, "", "", "")
			If dttScratch.Rows.Count > 0 Then
				strGesVarRoot = NTSCStr(dttScratch.Rows(0).Item("ar_gesvar"))
				nRRFencePadre = NTSCInt(dttScratch.Rows(0).Item("ar_rrfence"))
				dFcorrltPadre = NTSCDec(dttScratch.Rows(0).Item("ar_fcorrlt"))
				dPerqta = NTSCDec(dttScratch.Rows(0).Item("ar_perqta"))
			End If
			dttScratch.Clear()
			' A per-quantity of 0, whether stored or left at its default, is treated as 1.
			If dPerqta = 0 Then dPerqta = 1

			' For a phase of the parent, the ARTFASI row for that phase replaces the article's
			' fence and lead-time factor. bEseguiCalcoloFigli records that the row was found, so
			' that children are dated with the phase values.
			If nFase > 0 Then
				bEseguiCalcoloFigli = False
				oCldComm.ValCodiceDb(nFase.ToString(), strDitta, "ARTFASI", "N", "", dttScratch, strCodart, "", "")
				If dttScratch.Rows.Count > 0 Then
					nRRFenceFase = NTSCInt(dttScratch.Rows(0).Item("af_rrfence"))
					nRRFencePadre = nRRFenceFase
					dFcorrltFase = NTSCDec(dttScratch.Rows(0).Item("af_fcorrlt"))
					dFcorrltPadre = dFcorrltFase
					bEseguiCalcoloFigli = True
				End If
				dttScratch.Clear()
			End If

			' Only the outermost call stores the root code, per-quantity and quantity in class
			' fields, which deeper phantom calls read for their phase rows. strCodartRoot must be
			' set here, before the child lookup below that receives it.
			If nLiv = 0 Then
				strCodartRoot = strCodart
				dPerqtaRoot = dPerqta
				dQuantRoot = dQuant
				bStopFasi = False

				' Columns are added without checking whether they exist, so at level 0 dttFigliOut
				' must arrive without them. DataColumnCollection.Add throws on a duplicate name,
				' and the Catch turns that into an NTSException.
				dttFigliOut.Clear()

				' Aggiunge le colonne alla datatable dttFigliOut
				dttFigliOut.Columns.Add("md_codfigli", GetType(String))
				dttFigliOut.Columns.Add("md_fasefigli", GetType(Integer))
				dttFigliOut.Columns.Add("md_unmis", GetType(String))
				dttFigliOut.Columns.Add("md_ump", GetType(String))
				dttFigliOut.Columns.Add("md_misura1", GetType(Decimal))
				dttFigliOut.Columns.Add("md_misura2", GetType(Decimal))
				dttFigliOut.Columns.Add("md_misura3", GetType(Decimal))
				dttFigliOut.Columns.Add("md_codmaga", GetType(Integer))
				dttFigliOut.Columns.Add("md_proven", GetType(String))
				dttFigliOut.Columns.Add("md_note", GetType(String))

				dttFigliOut.Columns.Add("md_quant", GetType(Decimal))			' SERVE PER MEMORIZZARE QUANTITA' PREVISTA DL MATERIALE
				dttFigliOut.Columns.Add("md_colli", GetType(Decimal))
				dttFigliOut.Columns.Add("md_datcons", GetType(Date))			' SERVE A MEMORIZZARE LA DATA DI CONSEGNA (NON LA DISPONIBILITA' GRAFICA) DEL PRIMO FIGLIO
				dttFigliOut.Columns.Add("md_listino", GetType(Integer))		' SERVE A MEMORIZZARE IL LISTINO
				dttFigliOut.Columns.Add("md_rigah", GetType(Integer))			' SERVE PER MEMORIZZARE IL NUMERO DI RIGA DELLA DISTIN CORPO
				dttFigliOut.Columns.Add("md_codclie", GetType(Integer))
				dttFigliOut.Columns.Add("md_commeca", GetType(Integer))
				dttFigliOut.Columns.Add("md_subc", GetType(String))
				dttFigliOut.Columns.Add("md_codcena", GetType(Integer))
				dttFigliOut.Columns.Add("md_famprod", GetType(String))

				dttFigliOut.Columns.Add("md_rigafigli", GetType(Integer))		' SERVE PER MEMORIZZARE IL NUMERO DI RIGA DELLA DISTIN CORPO
				dttFigliOut.Columns.Add("md_rowcorr", GetType(Integer))		' SERVE PER MEMORIZZARE IL NUMERO DI RIGA DELLA DISTIN CORPO
				dttFigliOut.Columns.Add("md_magclav", GetType(Integer))

				dttFigliOut.Columns.Add("md_descrtagliaroot", GetType(String))
				dttFigliOut.Columns.Add("md_indicetagliaroot", GetType(Integer))
				dttFigliOut.Columns.Add("md_descrtagliapadr", GetType(String))
				dttFigliOut.Columns.Add("md_indicetagliapadr", GetType(Integer))

				dttFigliOut.Columns.Add("md_interr", GetType(String))

				dttFigliOut.AcceptChanges()
			End If

			' Both lookups fill dttFigli and dttFigliFasi. The phase version is used only when
			' nFase is positive, and a False from either ends this level with False.
			If nFase > 0 Then
				If Not oCldComm.TrattaDbDocFasi_TrovaFiglieLav( _
				strDitta, strCodart, nFase, strGesVarRoot, dtDatval, _
				strCodartRoot, strTipoArtConf, _
				bUsaFiltroPadre, bUsaFiltroCommessa, lCodClie, _
				lCommeca, strDescrTagliaPadr, nIndiceTagliaPadr, dttFigli, dttFigliFasi) Then Return False

			Else		'SONO PER ASSEMBLAGG
				If Not oCldComm.TrattaDbDoc_TrovaFiglieLav(strDitta, strCodart, strGesVarRoot, dtDatval, _
					strCodartRoot, strTipoArtConf, _
					bUsaFiltroPadre, bUsaFiltroCommessa, lCodClie, _
					lCommeca, strDescrTagliaPadr, nIndiceTagliaPadr, dttFigli, dttFigliFasi) Then Return False
			End If

			' lRow advances for every child row, including those skipped below, so md_rowcorr
			' reflects the position in the overall scan rather than the count of rows written.
			For Each rowFigli In dttFigli.Rows

				With rowFigli
					lRow = lRow + 1

					' A child whose ar_consmrp is not 'S' produces nothing: no output row, no
					' recursion and no phase rows.
					If .Item("ar_consmrp").ToString <> "S" Then
						'NON USCIRE PER QUESTOMOTIVO, MA CONTROLLA SE ESISTE UNA DISTINTA BASE _
						'PER IL FIGLIO, agli effetti logistici agisce come un articolo fantasma

					Else

						' When md_perpz is 1 the requirement is linear: parent quantity times
						' (md_quantump + md_sfrido). For example, 10 x (2 + 0.1) = 21.
						If NTSCDec(.Item("md_perpz")) = 1 Then
							dQuantTot = dQuant * (NTSCDec(.Item("md_quantump")) + NTSCDec(.Item("md_sfrido")))

						Else			'SE ESISTONO % DI SFRIDO CONSIDERA QUANTITA SENZA SFRIDO
							' Otherwise one lot serves md_perpz parents. The parent quantity is
							' divided by md_perpz and rounded up to whole lots, and only
							' md_quantump is applied, with no scrap. Example: dQuant 10 and
							' md_perpz 4 give 2.5; Fix gives 2, which is below 2.5, so it becomes
							' 3, and dQuantTot = 3 x md_quantump. A md_perpz of 0 makes the
							' Decimal division throw, and the Catch rethrows that as an
							' NTSException.
							dColliPadre = dQuant / NTSCDec(.Item("md_perpz"))

							lColliPadre = NTSCInt(Fix(dColliPadre))
							If lColliPadre < dColliPadre Then
								lColliPadre = lColliPadre + 1
							End If
							dQuantTot = lColliPadre * NTSCDec(.Item("md_quantump"))
						End If
						dQuantTot = ArrDbl(dQuantTot, 3)
						' Converts the child quantity from md_ump into md_unmis using the three
						' measures, with the result going to dColliFiglio. On failure the message,
						' if any, is appended and the child is skipped entirely.
						If Not ConvQuantUM(strDitta, _
							.Item("md_codfigli").ToString, _
							.Item("md_ump").ToString, _
							dQuantTot, NTSCDec(.Item("md_misura1")), NTSCDec(.Item("md_misura2")), _
							NTSCDec(.Item("md_misura3")), _
							.Item("md_unmis").ToString, dColliFiglio, strErrorConvQuUM, 3, ".", ".", -1, ".", -1, ".", ".") Then
							If strErrorConvQuUM <> "" Then
								strError = strError & vbCrLf & strErrorConvQuUM
							End If
						Else

							' Back-scheduling moves the parent's dtDatcons back by the fence plus
							' Int(lead-time factor x parent quantity) days, then forward by
							' md_ritardo; note that the parent quantity dQuant is used here, not
							' dQuantTot. Example: fence 2, factor 0.5, dQuant 10 and md_ritardo 1
							' give -(2 + 5) + 1 = -6 days. In phase mode a found phase row
							' supplies fence and factor for every child; otherwise the child row's
							' RRFence and Fcorrlt columns are used.
							If nFase > 0 Then			' ivano added for Logistica G.A.F.
								nRRFenceFiglio = NTSCInt(IIf(bEseguiCalcoloFigli, nRRFenceFase, NTSCDec(.Item("RRFence"))))

								dFcorrltFiglio = NTSCDec(IIf(bEseguiCalcoloFigli, dFcorrltFase, NTSCDec(.Item("Fcorrlt"))))

								dtDatConsFase = DateAddEx(strDitta, "d", ((nRRFenceFiglio + Int(dFcorrltFiglio * dQuant)) * -1) + NTSCDec(.Item("md_ritardo")), dtDatcons, 0, 0)
							Else
								dtDatConsFase = DateAddEx(strDitta, "d", ((NTSCDec(.Item("RRFence")) + Int(NTSCDec(.Item("Fcorrlt")) * dQuant)) * -1) + NTSCDec(.Item("md_ritardo")), dtDatcons, 0, 0)
							End If
							' strSubc is ByVal but is changed here, so the blank persists for
							' later children of this call and is passed down. Without a job
							' (lCommeca 0) it is always a single blank.
							If strSubc = "" Then
								strSubc = " "
							End If

							If lCommeca = 0 Then strSubc = " "

							' Reset for each child. A phantom child (md_interr 'F' or
							' FiglioFantasma 'S') that is also phase-managed has its phantom mark
							' ignored, with a warning, and takes the normal-row branch below.
							bFiglioGestitoAfasi = False
							If (.Item("md_interr").ToString = "F" Or .Item("FiglioFantasma").ToString = "S") And .Item("ar_gesfasi").ToString = "S" Then
								bFiglioGestitoAfasi = True
								strError = strError & vbCrLf & oApp.Tr(Me, 128600645955156250, "L'articolo figlio |'" & .Item("md_codfigli").ToString & "'| (incluso nella distinta base di |'" & strCodart & "'|) risulta essere un articolo con distinta base fantasma (o legame fantasma). Essendo un articolo gestito a fasi viene ignorata l'indicazione fantasma e trattato come livello di distinta normale.")
							End If

							' Size, colour and variant default to the parent's values and are
							' changed below only when the root has a size description.
							strDescrTagliaFiglio = strDescrTagliaPadr
							nIndiceTagliaFiglio = nIndiceTagliaPadr
							strColoreFiglio = strColorePadr
							strVarianteTagliaFiglio = strVarianteTagliaPadr

							' Phantom branch: the child gets no row of its own, and its children
							' are exploded in place by the recursive call.
							If (.Item("md_interr").ToString = "F" Or .Item("FiglioFantasma").ToString = "S") And bFiglioGestitoAfasi = False Then
								'controllo se l'articolo padre ha taglia/colore
								If strDescrTagliaRoot <> "" And strDescrTagliaRoot <> " " Then
									'cerco la descrtaglia usata dall'articolo figlio. 
									'Nel caso di articolo base utilizzo il valore letto su DistBase.FiglioColore.
									'Nel caso di articolo composto utilizzo il valore letto su DistBase.TipoOpzFiglio.

									If NTSCInt(.Item("TaglieColoriFiglio")) = 0 Then 'figlio base
										' Base child: for types C and G the size variant is looked
										' up from the bill row using the parent's size index, and
										' an empty result drops the colour. Other types carry no
										' variant.
										Select Case .Item("md_tctipo").ToString
											Case "C", "G"
												strVarianteTagliaFiglio = oCldComm.TrattaDb_GetVarianteTagliafiglio(strDitta, _
												NTSCStr(.Item("md_coddb")), _
												NTSCStr(.Item("md_riga")), _
												nIndiceTagliaFiglio)
												If strVarianteTagliaFiglio = "" Then strColoreFiglio = ""
											Case Else
												strVarianteTagliaFiglio = ""
										End Select

										' A base child carries no size of its own, and it keeps
										' colour and variant only when TipoOpzFiglio is 'G'.
										strDescrTagliaFiglio = ""
										nIndiceTagliaFiglio = 0

										If .Item("TipoOpzFiglio").ToString <> "G" Then
											strColoreFiglio = ""
											strVarianteTagliaFiglio = ""
										End If

									Else 'figlio composto
										' A composite child never carries a size variant; only its
										' size description and index are resolved, for types C and
										' G.
										strVarianteTagliaFiglio = ""
										Select Case NTSCStr(.Item("md_tctipo"))
											Case "C", "G"
												' Composite child: nIndiceTagliaFiglio is both input
												' and output. A resulting index of 0 clears the
												' colour.
												oCldComm.TrattaDb_GetTagliafiglio(strDitta, _
																					NTSCStr(.Item("md_coddb")), _
																					NTSCStr(.Item("md_riga")), _
																					nIndiceTagliaFiglio, _
																					strDescrTagliaFiglio, _
																					nIndiceTagliaFiglio)
												If nIndiceTagliaFiglio = 0 Then strColoreFiglio = ""
											Case Else

										End Select
									End If

									' A remaining colour is remapped for types D, E and G from the
									' parent's colour through the bill row.
									If strColoreFiglio <> "" Then
										Select Case NTSCStr(.Item("md_tctipo"))
											Case "D", "E", "G"
												strColoreFiglio = oCldComm.TrattaDb_GetVarianteColorefiglio(strDitta, _
												.Item("md_coddb").ToString, _
												NTSCStr(.Item("md_riga")), _
												strColorePadr)
										End Select
									End If

								End If

								' The next level receives phase 0 (assembly), and the
								' back-scheduled date, dQuantTot and dColliFiglio become its date,
								' quantity and lots. Price and unit codes are blanked, nLiv + 1
								' feeds the depth guard, and bFantasma True makes its phase rows
								' refer to the root. Tables, counters and strError are shared
								' ByRef, and a False from below ends this level too.
								If Not TrattaDbDoc_TrovaFiglieLav(dttFigliOut, dttLavOut, strTipoArtConf, bUsaFiltroCommessa, bRiportaFasiFantasmi, bUsaFiltroPadre, strDitta, strError, NTSCStr(.Item("md_codfigli")), 0, lRigaPadre, dtDatval, lCommeca, strSubc, lCodClie, dtDatConsFase, dQuantTot, dColliFiglio, _
									lCodCena, strFamProd, nMagClav, lRigaFigli, dCostoLav, "", "", "", nLiv + 1, lCount, lRow, lRowFase, lFaseSucc, True, _
									strDescrTagliaRoot, strDescrTagliaFiglio, nIndiceTagliaRoot, nIndiceTagliaFiglio, strColoreRoot, strColoreFiglio, strVarianteTagliaFiglio) Then Return False
							Else

								' Normal child: the same size resolution as the phantom branch,
								' except that the colour is remapped only when TipoOpzFiglio is
								' 'G'.
								If strDescrTagliaRoot <> "" And strDescrTagliaRoot <> " " Then
									'cerco la descrtaglia usata dall'articolo figlio. 
									'Nel caso di articolo base utilizzo il valore letto su DistBase.FiglioColore.
									'Nel caso di articolo composto utilizzo il valore letto su DistBase.TipoOpzFiglio.

									If NTSCInt(.Item("TaglieColoriFiglio")) = 0 Then 'figlio base
										Select Case .Item("md_tctipo").ToString
											Case "C", "G"
												strVarianteTagliaFiglio = oCldComm.TrattaDb_GetVarianteTagliafiglio(strDitta, _
												NTSCStr(.Item("md_coddb")), _
												NTSCStr(.Item("md_riga")), _
												nIndiceTagliaFiglio)
												If strVarianteTagliaFiglio = "" Then strColoreFiglio = ""
											Case Else
												strVarianteTagliaFiglio = ""
										End Select

										strDescrTagliaFiglio = ""
										nIndiceTagliaFiglio = 0

										If .Item("TipoOpzFiglio").ToString <> "G" Then
											strColoreFiglio = ""
											strVarianteTagliaFiglio = ""
										End If

									Else 'figlio composto
										strVarianteTagliaFiglio = ""
										Select Case NTSCStr(.Item("md_tctipo"))
											Case "C", "G"
												oCldComm.TrattaDb_GetTagliafiglio(strDitta, _
																					NTSCStr(.Item("md_coddb")), _
																					NTSCStr(.Item("md_riga")), _
																					nIndiceTagliaFiglio, _
																					strDescrTagliaFiglio, _
																					nIndiceTagliaFiglio)
												If nIndiceTagliaFiglio = 0 Then strColoreFiglio = ""
											Case Else

										End Select

									End If

									' With TipoOpzFiglio 'G' the written code is composed from the
									' child code and the colour. A 'G' child whose colour ended up
									' empty is skipped without any message.
									If .Item("TipoOpzFiglio").ToString = "G" Then
										If strColoreFiglio <> "" Then
											Select Case NTSCStr(.Item("md_tctipo"))
												Case "D", "E", "G"
													strColoreFiglio = oCldComm.TrattaDb_GetVarianteColorefiglio(strDitta, _
													.Item("md_coddb").ToString, _
													NTSCStr(.Item("md_riga")), _
													strColorePadr)
											End Select
											' The size variant is appended only when both colour
											' and variant are set. For example, code X, colour R
											' and variant 42 give X R 42 joined together, and with
											' no variant the result is X R joined.
											strCodicefigliFasi = NTSCStr(.Item("md_codfigli")) & strColoreFiglio
											If strColoreFiglio <> "" And strVarianteTagliaFiglio <> "" Then strCodicefigliFasi = strCodicefigliFasi & strVarianteTagliaFiglio

											' The composed code must exist as an article before a
											' row is written for it.
											oCldComm.ValCodiceDb(strCodicefigliFasi, strDitta, "ARTICO", "S", "", dttScratch, "", "", "")
											If dttScratch.Rows.Count > 0 Then

												' md_rigah takes the parent row number and
												' md_rigafigli the caller's value. md_rowcorr takes
												' the running scan position, and md_descrtagliapadr
												' and md_indicetagliapadr take the size resolved for
												' this child.
												dttFigliOut.Rows.Add(dttFigliOut.NewRow)
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_codfigli") = strCodicefigliFasi
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_fasefigli") = .Item("md_fasefigli")
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_unmis") = .Item("md_unmis")
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_ump") = .Item("md_ump")
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_misura1") = .Item("md_misura1")
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_misura2") = .Item("md_misura2")
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_misura3") = .Item("md_misura3")
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_codmaga") = .Item("md_codmaga")
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_proven") = .Item("md_proven")
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_note") = .Item("md_note")
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_quant") = dQuantTot
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_colli") = dColliFiglio

												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_datcons") = dtDatConsFase
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_rigah") = lRigaPadre        'serve a memorizzare il codice del padre per il link con callo fasi
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_codclie") = lCodClie
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_commeca") = lCommeca
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_subc") = strSubc
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_codcena") = lCodCena
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_famprod") = strFamProd

												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_rigafigli") = lRigaFigli
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_rowcorr") = lRow
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_magclav") = nMagClav

												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_descrtagliaroot") = strDescrTagliaRoot
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_indicetagliaroot") = nIndiceTagliaRoot
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_descrtagliapadr") = strDescrTagliaFiglio
												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_indicetagliapadr") = nIndiceTagliaFiglio

												dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_interr") = .Item("md_interr")
												dttFigliOut.AcceptChanges()
												' lCount counts written rows across all levels and
												' feeds the empty-bill check at the end of the
												' outermost call.
												lCount = lCount + 1
											Else
												' A composed code missing from ARTICO is reported
												' and the child is skipped. The scratch table holds
												' no rows on this path, so skipping its Clear does
												' no harm.
												strError = strError & vbCrLf & oApp.Tr(Me, 128599976241406250, "Articolo |'" & strCodicefigliFasi & "'| inesistente. Sarà scartato." & _
													 "Verificare la distinta dell'articolo padre |'" & UCase(strCodart) & "'|.")
												Continue For
											End If
											' Emptied so the next composed-code lookup tests only
											' its own result.
											dttScratch.Clear()
										Else

											Continue For
										End If ' fine controllo . variante

									Else
										' Row with the plain child code for non-'G' children; its
										' fields are filled the same way as the composed-code row.
										dttFigliOut.Rows.Add(dttFigliOut.NewRow)
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_codfigli") = .Item("md_codfigli")
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_fasefigli") = .Item("md_fasefigli")
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_unmis") = .Item("md_unmis")
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_ump") = .Item("md_ump")
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_misura1") = .Item("md_misura1")
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_misura2") = .Item("md_misura2")
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_misura3") = .Item("md_misura3")
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_codmaga") = .Item("md_codmaga")
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_proven") = .Item("md_proven")
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_note") = .Item("md_note")
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_quant") = dQuantTot
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_colli") = dColliFiglio

										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_datcons") = dtDatConsFase
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_rigah") = lRigaPadre        'serve a memorizzare il codice del padre per il link con callo fasi
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_codclie") = lCodClie
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_commeca") = lCommeca
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_subc") = strSubc
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_codcena") = lCodCena
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_famprod") = strFamProd

										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_rigafigli") = lRigaFigli
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_rowcorr") = lRow
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_magclav") = nMagClav

										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_descrtagliaroot") = strDescrTagliaRoot
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_indicetagliaroot") = nIndiceTagliaRoot
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_descrtagliapadr") = strDescrTagliaFiglio
										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_indicetagliapadr") = nIndiceTagliaFiglio

										dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_interr") = .Item("md_interr")
										dttFigliOut.AcceptChanges()
										lCount = lCount + 1
									End If

								Else
									' Without a root size description, the child's own code is
									' written unchanged, with the parent's size carried in the
									' padr columns.
									dttFigliOut.Rows.Add(dttFigliOut.NewRow)
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_codfigli") = .Item("md_codfigli")
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_fasefigli") = .Item("md_fasefigli")
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_unmis") = .Item("md_unmis")
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_ump") = .Item("md_ump")
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_misura1") = .Item("md_misura1")
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_misura2") = .Item("md_misura2")
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_misura3") = .Item("md_misura3")
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_codmaga") = .Item("md_codmaga")
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_proven") = .Item("md_proven")
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_note") = .Item("md_note")
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_quant") = dQuantTot
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_colli") = dColliFiglio

									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_datcons") = dtDatConsFase
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_rigah") = lRigaPadre        'serve a memorizzare il codice del padre per il link con callo fasi
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_codclie") = lCodClie
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_commeca") = lCommeca
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_subc") = strSubc
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_codcena") = lCodCena
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_famprod") = strFamProd

									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_rigafigli") = lRigaFigli
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_rowcorr") = lRow
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_magclav") = nMagClav

									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_descrtagliaroot") = strDescrTagliaRoot
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_indicetagliaroot") = nIndiceTagliaRoot
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_descrtagliapadr") = strDescrTagliaFiglio
									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_indicetagliapadr") = nIndiceTagliaFiglio

									dttFigliOut.Rows(dttFigliOut.Rows.Count - 1).Item("md_interr") = .Item("md_interr")
									dttFigliOut.AcceptChanges()
									lCount = lCount + 1
								End If

							End If
						End If
					End If
				End With
			Next
			' Only the outermost call warns about an empty bill, and the warning is suppressed
			' when that call was entered with lCount = -1.
			If nLiv = 0 Then
				If lCount = 0 Then
					If bPrimoCiclo = False Then
						strError = strError & vbCrLf & oApp.Tr(Me, 128599993230156250, "Per l'articolo |" & strCodart & "| non sono stati trovati materiali nella distinta base.")
					End If
				End If
			End If
			'Fine della trattatura dei figli

			If bFantasma = True And bRiportaFasiFantasmi = False Then
			Else
				'Calcola lavorazioni a tempo
				If bStopFasi = True Then GoTo FINE
				' Phase rows are written unless this is a phantom level and bRiportaFasiFantasmi
				' is False; bStopFasi, reset at level 0, skips them when True. On first use the
				' table is rebuilt from this call's dttFigliFasi schema plus dd_ columns. Because
				' dttLavOut is ByRef, the caller and later levels receive the new table, and the
				' dd_codartpadre test stops it from being rebuilt.
				If Not dttLavOut.Columns.Contains("dd_codartpadre") Then
					dttLavOut.Clear()
					dttLavOut = dttFigliFasi.Clone
					dttLavOut.Columns.Add("dd_codartpadre", GetType(String))
					dttLavOut.Columns.Add("dd_rrfencepadre", GetType(Integer))
					dttLavOut.Columns.Add("dd_fcorrltpadre", GetType(Decimal))
					dttLavOut.Columns.Add("dd_perqtapadre", GetType(Decimal))
					dttLavOut.Columns.Add("dd_quant", GetType(Decimal))
					dttLavOut.Columns.Add("dd_datcons", GetType(Date))
					dttLavOut.Columns.Add("dd_rigah", GetType(Integer))
					dttLavOut.Columns.Add("dd_numlav", GetType(Integer))
					dttLavOut.Columns.Add("dd_sufase", GetType(Integer))
					dttLavOut.Columns.Add("dd_costolav", GetType(Decimal))
					dttLavOut.Columns.Add("dd_quantfant", GetType(Decimal))
					dttLavOut.Columns.Add("dd_umprz", GetType(String))
					dttLavOut.Columns.Add("dd_unmis", GetType(String))
					dttLavOut.Columns.Add("dd_ump", GetType(String))
					dttLavOut.Columns.Add("dd_colli", GetType(Decimal))
				End If

				' Each phase takes the next lRowFase value as dd_numlav, and that numbering is
				' shared across all levels.
				For Each rowFigliFasi As DataRow In dttFigliFasi.Rows
					lRowFase = lRowFase + 1
					dttLavOut.ImportRow(rowFigliFasi)
					' At a phantom level the phase is attributed to the root article, with the
					' root's per-quantity and quantity; at a normal level these describe the
					' current parent.
					dttLavOut.Rows(dttLavOut.Rows.Count - 1).Item("dd_codartpadre") = IIf(bFantasma, strCodartRoot, strCodart).ToString
					dttLavOut.Rows(dttLavOut.Rows.Count - 1).Item("dd_rrfencepadre") = nRRFencePadre
					dttLavOut.Rows(dttLavOut.Rows.Count - 1).Item("dd_fcorrltpadre") = dFcorrltPadre
					dttLavOut.Rows(dttLavOut.Rows.Count - 1).Item("dd_perqtapadre") = NTSCDec(IIf(bFantasma, dPerqtaRoot, dPerqta))
					dttLavOut.Rows(dttLavOut.Rows.Count - 1).Item("dd_quant") = NTSCDec(IIf(bFantasma, dQuantRoot, dQuant))
					' dd_datcons is the date this level received, not a back-scheduled child date.
					dttLavOut.Rows(dttLavOut.Rows.Count - 1).Item("dd_datcons") = dtDatcons
					dttLavOut.Rows(dttLavOut.Rows.Count - 1).Item("dd_rigah") = lRigaPadre
					dttLavOut.Rows(dttLavOut.Rows.Count - 1).Item("dd_numlav") = lRowFase
					' dd_sufase, dd_costolav, dd_quantfant, the unit codes and dd_colli are copied
					' from parameters unchanged, so phantom levels record blank unit codes.
					dttLavOut.Rows(dttLavOut.Rows.Count - 1).Item("dd_sufase") = lFaseSucc
					dttLavOut.Rows(dttLavOut.Rows.Count - 1).Item("dd_costolav") = dCostoLav
					' At a phantom level this keeps the phantom's own quantity, while dd_quant
					' holds the root's.
					dttLavOut.Rows(dttLavOut.Rows.Count - 1).Item("dd_quantfant") = dQuant
					dttLavOut.Rows(dttLavOut.Rows.Count - 1).Item("dd_umprz") = strUmprz
					dttLavOut.Rows(dttLavOut.Rows.Count - 1).Item("dd_unmis") = strUnmis
					dttLavOut.Rows(dttLavOut.Rows.Count - 1).Item("dd_ump") = strUmp
					dttLavOut.Rows(dttLavOut.Rows.Count - 1).Item("dd_colli") = dColli
					dttLavOut.AcceptChanges()
				Next
			End If
FINE:
			' Reached either normally or by the bStopFasi jump, and both paths return True.
			TrattaDbDoc_TrovaFiglieLav = True

		Catch ex As Exception

			' Any exception, including one raised at a nested level, is wrapped by GestError into
			' an NTSException, and it is wrapped again at each level it passes through on the way
			' up.
			Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

		Finally
			' Runs on every exit, including the early Return False paths, and empties only the
			' local tables; dttFigliOut and dttLavOut are left to the caller.
			dttScratch.Clear()
			dttFigliFasi.Clear()
			dttFigli.Clear()

		End Try
	End Function
End Class
