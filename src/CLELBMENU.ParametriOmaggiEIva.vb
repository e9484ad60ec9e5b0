' Holds the input and result containers for document totals and payment due dates, plus helpers
' for promotion gift lines and VAT rates. Gift handling works in three steps:
' CalcolaOmaggiDaPromozioni_AggiornaMassimoOmaggi caps a requested gift quantity against
' per-promotion limit tables, CalcolaOmaggiDaPromozioni_DuplicaDatatable copies a table's columns
' and rows, and AggiungiArticoliOmaggio inserts or increments gift rows in the document body grid
' held by NTSPromozioni. AliquotaIva keeps VAT rate rows in the shared dttCiva cache, which
' AggiungiIva and ScorporaIva read through it. Every method catches exceptions and passes them to
' GestError, then either rethrows them or raises a remote event.
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

Imports SytaVan.CLN__STD
Imports SytaVan.CLN__TXT
Imports SytaVan.CLE__APP
Imports SytaVan.CLU__FNTAPP
Imports SytaVan.CLD__MSG
Imports SytaVan.CLU_STRUTTURE

Partial Public Class CLELBMENU
	Inherits CLE__BASN

	'cache per IVA

#Region "Parametri"


	''' <summary>
	''' Public switches and VAT codes with no behaviour of their own. Only
	''' bCalcolaSpeseTraspSoloNuovi, nCodivacascom and nCodivaspegen have explicit defaults (False,
	''' 0, 0).
	''' </summary>
	Public Class Parametri
		Public bNew As Boolean
		Public bDocEmesso As Boolean
		Public strNomProg As String
		Public bCalcolaBolli As Boolean
		Public bCalcolaColli As Boolean
		Public bCalcolaPesoNetto As Boolean
		Public bCalcolaPesoLordo As Boolean
		Public bNonCalcolaProvvig As Boolean
		Public strCalcolaSpeseTrasp As String
		Public bCalcolaSpeseTraspSoloNuovi As Boolean = False
		Public bUsaVettore1perCalcoloSpeseTrasp As Boolean
		Public bCalcolaColliPesiSuDocAperti As Boolean
		Public nGestScostAcconti As Integer
		Public dImpoScostAcconti As Decimal
		'nuovi pesi
		Public bCalcPesi As Boolean
		Public bNoPesiSuRigheKitFittizie As Boolean
		Public bSbloccaIva As Boolean

		Public nPeveIva15 As Integer
		Public nPeacIva15 As Integer
		Public nPeveIvaInc As Integer
		Public nPeacIvainc As Integer
		Public nCodese As Integer
		Public bIncassoTotalePagContanti As Boolean
		Public bSegueFatt As Boolean
		Public bDeterminaBolliSuOperazEsenti As Boolean
		Public nCodivacascom As Integer = 0 'ex nCodivaryin
		Public nCodivaspegen As Integer = 0 'ex nCodivaporse

	End Class
#End Region

#Region " OutTestata "
	''' <summary>
	''' Result holder for document totals. Scalar totals start at 0. A VB array declared with bound
	''' (8) has 9 slots, indexes 0 to 8.
	''' </summary>
	Public Class OutTestata
		' prc-tot----------
		Public dTotMerce As Decimal = 0
		Public dTotmercev As Decimal = 0

		'prc-lordo---------------
		Public dTotlordo As Decimal = 0
		Public dTotlordov As Decimal = 0
		Public dTotSpese As Decimal = 0
		Public dTotSpesev As Decimal = 0
		Public dTotImpon As Decimal = 0
		Public dTotImponv As Decimal = 0
		Public dTotIva As Decimal = 0
		Public dTotIvav As Decimal = 0
		Public dTotdoc As Decimal = 0
		Public dTotdocv As Decimal = 0

		'prc-omag---------------
		Public dTotomag As Decimal = 0
		Public dTotomagv As Decimal = 0

		'prc-sommaryinc--------------------
		Public dTotdocsom As Decimal = 0
		Public dTotdocsomv As Decimal = 0
		Public dRimanenza As Decimal = 0
		Public dRimanenzav As Decimal = 0
		Public dSpeimb As Decimal = 0
		Public dSpeimbv As Decimal = 0
		Public dSpeacc As Decimal = 0
		Public dSpeaccv As Decimal = 0
		Public dSpeinc As Decimal = 0
		Public dSpeincv As Decimal = 0
		Public dBolli As Decimal = 0
		Public dBolliv As Decimal = 0

		'PRC-TOTCALC------------------
		Public nCodiva(8) As Integer
		Public dImponib(8) As Decimal
		Public dImposta(8) As Decimal
		Public dImponibv(8) As Decimal
		Public dImpostav(8) As Decimal

		''' <summary>
		''' An upper bound of 20 gives 21 elements, indexes 0 to 20, in nCcontr, dImpocont and
		''' dImpcontv.
		''' </summary>
		Public nCcontr(20) As Integer
		Public dImpocont(20) As Decimal
		Public dImpcontv(20) As Decimal

		Public dImpprov As Decimal = 0

		Public dTotprov As Decimal = 0	' da documento o meno i valori di carico numerico senza separazione su civa
		Public dTotprov2 As Decimal = 0 ' da documento o meno i valori di carico numerico separazione su civa

		Public dTotcoll As Decimal = 0
		Public dPeso As Decimal = 0 'Lordo
		Public dPesonetto As Decimal = 0 'Netto
		Public dTotquant As Decimal = 0
		Public dDiffDA As Decimal = 0
		Public dDiffIva As Decimal = 0
		Public dDiffCorpoRighe As Decimal = 0

		Public dTotimpocontr As Decimal = 0
		Public dTotimporighe As Decimal = 0

		Public nCodivaOMAGP(8) As Integer
		Public dImponibOMAGP(8) As Decimal
		Public dImpostaOMAGP(8) As Decimal
		Public dImponibvOMAGP(8) As Decimal
		Public dImpostavOMAGP(8) As Decimal
		Public dImponibcivaOMAGP(8) As Decimal
		Public dImponibcivavOMAGP(8) As Decimal
		Public dImponibciva(8) As Decimal
		Public dImponibcivav(8) As Decimal
		Public dTotmerceciva As Decimal = 0
		Public dTotmercecivav As Decimal = 0
		Public dTotlordociva As Decimal = 0
		Public dTotlordocivav As Decimal = 0

		Public dPagato As Decimal = 0
		Public dPagatov As Decimal = 0
		Public dPagato2 As Decimal = 0
		Public dResto As Decimal = 0
		Public dAbbuono As Decimal = 0
		Public dAbbuonov As Decimal = 0

		Public nIvaSpeseIncasso As Integer = 0

		Public dEdCompens As Decimal = 0
		Public dEdTotaccscal As Decimal = 0
		Public dBaseSpegen As Decimal = 0
		Public dEdSpegen As Decimal = 0
		Public dBaseCascom As Decimal = 0
		Public dEdNonsoggiva As Decimal = 0
		Public dEdNonsogg As Decimal = 0
		Public dBaseRit As Decimal = 0
		Public dEdPercomp As Decimal = 0
		Public dEdPerrite As Decimal = 0
		Public dEdRitenut As Decimal = 0
		Public dEdAltriprev As Decimal = 0
		Public dEdTotdapagare As Decimal = 0
		Public dEdPerspegen As Decimal = 0
		Public dEdCascom As Decimal = 0

	End Class
#End Region

#Region " OutCorpo "
	Public Class OutCorpo
		Public dValore As Decimal = 0		'Valore Netto riga
		Public dValorev As Decimal = 0		'Valore Netto riga in V.valuta
	End Class
#End Region

#Region " ParamCalcScad "
	''' <summary>
	''' Input and output for due-date calculation. The strDatsca, dImpsca and dImpscaval arrays have
	''' bound 60, so each has 61 slots, 0 to 60.
	''' </summary>
	Public Class ParamCalcScad
		Public nCodpaga As Integer
		Public strDatrif As String

		Public dTotfat As Decimal
		Public dTotfatval As Decimal
		Public dIva As Decimal
		Public dIvaval As Decimal
		Public dSpese As Decimal
		Public dSpeseval As Decimal

		Public strDatsca(60) As String
		Public dImpsca(60) As Decimal
		Public dImpscaval(60) As Decimal

	End Class
#End Region

	'Aggiorna la massima quantita ammissibile per l'ottenimento di articoli in omaggio
	'le quantita totali raggiunte nella promozione dell'articolo richiesto
	Public Overridable Function CalcolaOmaggiDaPromozioni_AggiornaMassimoOmaggi(ByVal dtrPromo As DataRow, ByVal dtrOmaggio As DataRow, ByVal oPromozioni As NTSPromozioni) As Boolean

		' Applies up to two limits to dtrOmaggio's xx_quant, taken from tables named "C" and "P"
		' followed by the promotion code. The quantity can only go down, never up. For example, a
		' request of 10 with a C limit of 6 and a P limit of 4 becomes 6 and then 4.
		Try

			With dtrPromo

				' The table name is built from the integer value of tb_codrepr, so code 12 looks
				' for "C12". A missing table skips this limit entirely.
				If oPromozioni.dsPromoOmaggi.Tables.Contains("C" & CLN__STD.NTSCInt(.Item("tb_codrepr"))) Then
					' The per-article limit is looked up. If the article has no matching row, the
					' quantity stays as it is.
						Dim dtrMatch() As DataRow = oPromozioni.dsPromoOmaggi.Tables("C" & CLN__STD.NTSCInt(.Item("tb_codrepr"))).Select("mm_codart = " & CLN__STD.CStrSQL(dtrOmaggio("ar_codart")))
						If dtrMatch.Length > 0 Then
							If CLN__STD.NTSCDec(dtrOmaggio("xx_quant")) > CLN__STD.NTSCDec(dtrMatch(0)("QUANT")) Then
								dtrOmaggio("xx_quant") = dtrMatch(0)("QUANT")
							End If
						End If
				End If

				' Runs after the C check, so when both tables match, the smaller of the two limits
				' wins.
				If oPromozioni.dsPromoOmaggi.Tables.Contains("P" & CLN__STD.NTSCInt(.Item("tb_codrepr"))) Then
						Dim dtrMatch() As DataRow = oPromozioni.dsPromoOmaggi.Tables("P" & CLN__STD.NTSCInt(.Item("tb_codrepr"))).Select("mm_codart = " & CLN__STD.CStrSQL(dtrOmaggio("ar_codart")))
						If dtrMatch.Length > 0 Then

							If CLN__STD.NTSCDec(dtrOmaggio("xx_quant")) > CLN__STD.NTSCDec(dtrMatch(0)("QUANT")) Then
								dtrOmaggio("xx_quant") = dtrMatch(0)("QUANT")
							End If
						End If
				End If

			End With

			' If an exception is handled but not rethrown, control reaches End Function without a
			' Return, so the caller gets False.
			Return True

		Catch Err As Exception
			' GestErrorCallThrow decides whether the wrapped error is rethrown. When it is not,
			' the error is only reported through a remote event.
			If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
		End Try

	End Function

	'Duplica la struttura del datatable passato
	Public Overridable Sub CalcolaOmaggiDaPromozioni_DuplicaDatatable(ByVal dttFrom As DataTable, ByVal dttTo As DataTable)

		' Rebuilds dttTo as a copy of dttFrom. Only column names and types are copied; keys and
		' constraints are not.
		Try
			Dim dtcColoneFrom As DataColumn
			Dim dtrRigaFrom As DataRow

			' Rows are cleared before columns. A target with no columns is taken as already empty
			' and is left untouched.
			If dttTo.Columns.Count > 0 Then
				dttTo.Clear()
				dttTo.Columns.Clear()
			End If

			For Each dtcColoneFrom In dttFrom.Columns
				' Columns keep the source types, so "xx_quant > 0" compares numbers.
				dttTo.Columns.Add(dtcColoneFrom.ColumnName, dtcColoneFrom.DataType)
			Next

			For Each dtrRigaFrom In dttFrom.Rows
				' ItemArray maps position by position, which works because the columns were added
				' in the source order.
				dttTo.Rows.Add(dtrRigaFrom.ItemArray)
			Next

			' Marks every copied row as Unchanged, so the copy carries no pending Added state.
			dttTo.AcceptChanges()

		Catch Err As Exception
			If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
		End Try

	End Sub

	'Aggiunge alla griglia gli articoli da omaggiare
	Public Overridable Function AggiungiArticoliOmaggio(ByVal oPromozioni As NTSPromozioni) As Boolean
		Dim dtrArticoli() As DataRow
		Dim dtrRigaEcMatch() As DataRow

		Dim nInsertatRow As Integer = 0

		' Gift rows are inserted as a block, starting just before the first body row that is not a
		' "D" article of type S or O. If no such row exists, the block starts at index 0.
		Try

			With oPromozioni

				'Seleziono la prima riga nella griglia
				For nCont As Integer = 0 To .dttEc.Rows.Count - 1
					' For example, if rows 0 and 1 are D/S and D/O and row 2 is an ordinary
					' article, gifts go in at index 2.
					If (CLN__STD.NTSCStr(.dttEc.Rows(nCont)("ec_codart")) = "D" _
					AndAlso (CLN__STD.NTSCStr(.dttEc.Rows(nCont)("ec_tiporiga")) = "S" OrElse CLN__STD.NTSCStr(.dttEc.Rows(nCont)("ec_tiporiga")) = "O")) Then
					Else
						nInsertatRow = nCont
						Exit For
					End If
				Next

				' Only gift articles that are selected and have a quantity above zero are added.
				dtrArticoli = .dttOmaggi.Select("xx_sel = 'S' AND xx_quant > 0")
				For nContOmaggi As Integer = 0 To dtrArticoli.Length - 1

					' Cerco nella griglia se l'articolo richiesto è già presente in omaggio
					' Se l'articolo è già presente incremento le quantità
					' Se l'articolo non è presente lo aggiungo in ultima posizione
					dtrRigaEcMatch = .dttEc.Select("ec_codart = " & CLN__STD.CStrSQL(dtrArticoli(nContOmaggi)("ar_codart")) & " " & _
													"AND ec_tiporiga = 'O' " & _
													"AND ec_codrepr1out = " & CLN__STD.NTSCInt(dtrArticoli(nContOmaggi)("xx_codrepr")) & _
													CalcolaPromozioni_FiltroEvasione(oPromozioni))

					If dtrRigaEcMatch.Length = 0 Then

						.dttEc.Rows.InsertAt(.dttEc.NewRow, nInsertatRow)

						' The new row takes the current highest ec_riga plus the configured
						' increment, so a maximum of 30 with an increment of 10 gives 40.
						Dim dtrLast() As DataRow = .dttEc.Select("MAX(ec_riga) = ec_riga")

						.dttEc.Rows(nInsertatRow).Item("codditt") = "."
						.dttEc.Rows(nInsertatRow).Item("codditt") = oPromozioni.Parametri.strDitta
						.dttEc.Rows(nInsertatRow).Item("ec_riga") = CLN__STD.NTSCInt(dtrLast(0)("ec_riga")) + .Parametri.nIncremContatoreRiga
						.dttEc.Rows(nInsertatRow).Item("ec_codart") = dtrArticoli(nContOmaggi)("ar_codart")
						.dttEc.Rows(nInsertatRow).Item("ec_quant") = dtrArticoli(nContOmaggi)("xx_quant")
						.dttEc.Rows(nInsertatRow).Item("ec_stasino") = .Parametri.strStampaRigaOmaggi
						' A gift VAT code of zero leaves the row's ec_codiva as it is.
						If .Parametri.lCodivaOmaggi <> 0 Then
							.dttEc.Rows(nInsertatRow).Item("ec_codiva") = .Parametri.lCodivaOmaggi
						End If
						' The operator and ec_codrepc are filled in only when the promotion does
						' not come from an offer.
						If Not oPromozioni.Parametri.bDaOfferta Then
							.dttEc.Rows(nInsertatRow).Item("ec_codrepc") = .Parametri.strCodRepc
							.dttEc.Rows(nInsertatRow).Item("ec_opnome") = oApp.User.Nome
						End If
						'BUG-13616
						.dttEc.Rows(nInsertatRow).Item("ec_tiporiga") = "O"

						' Links the new row to the promotion named in xx_codrepr, which later
						' matches use through ec_codrepr1out.
						Me.CalcolaPromozioni_AggiornaPromozioneDiRigaOut(CLN__STD.NTSCInt(dtrArticoli(nContOmaggi)("xx_codrepr")), .dttEc.Rows(nInsertatRow))

						' Moves the insert position forward so that the next new gift lands after
						' this one, keeping the order of dtrArticoli.
						nInsertatRow += 1

					Else

						' A gift row that already exists for the same article and promotion, and
						' that passes the evasion filter, has the new quantity added to it, so 3
						' plus 2 gives 5.
						dtrRigaEcMatch(0).Item("ec_quant") = CLN__STD.NTSCDec(dtrRigaEcMatch(0).Item("ec_quant")) + CLN__STD.NTSCDec(dtrArticoli(nContOmaggi)("xx_quant"))

					End If

					If dtrArticoli.Length > 0 Then
						' Totals are recalculated once for each gift article processed, not once
						' at the end.
						ThrowRemoteEvent(New NTSEventArgs("CalcolaTotali", ""))
					End If
				Next

			End With

			' Recolours the grid only after every gift row has been placed.
			Me.CalcolaPromozioni_ColoreGrigliaPromozioni(oPromozioni)

			Return True

		Catch Err As Exception
			If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
		End Try

	End Function

	'ritorna l'aliquota Iva associata al codice iva
	Public Overridable Function AliquotaIva(ByVal lCodIva As Integer) As Decimal

		Dim dtrCiva As DataRow
		Dim dttCiva As New DataTable

		Try

			' Code 0 returns a rate of 0 without touching the cache or the database.
			If lCodIva = 0 Then
				Return 0
			End If

			' On first use, the cache is loaded from TABCIVA and keyed on tb_codciva so that
			' Rows.Find can look up a code.
			If Me.dttCiva.Rows.Count = 0 Then

				oCldComm.ValCodiceDb(lCodIva.ToString, "", "TABCIVA", "N", "", dttCiva, "", "", "")
				Me.dttCiva = dttCiva
				Me.dttCiva.PrimaryKey = New DataColumn() {Me.dttCiva.Columns("tb_codciva")}

			End If

			dtrCiva = Me.dttCiva.Rows.Find(lCodIva)

			' When a code is not in the cache, it is queried and the first returned row is
			' appended, so later calls for the same code are served from the cache.
			If dtrCiva Is Nothing Then

				oCldComm.ValCodiceDb(lCodIva.ToString, "", "TABCIVA", "N", "", dttCiva, "", "", "")
				Me.dttCiva.Rows.Add(dttCiva.Rows(0).ItemArray)
				dtrCiva = Me.dttCiva.Rows.Find(lCodIva)

			End If

			' A code that still cannot be found gives a rate of 0.
			If Not dtrCiva Is Nothing Then
				Return CLN__STD.NTSCDec(dtrCiva("tb_aliq"))
			End If

			Return 0

		Catch Err As Exception
			If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
		End Try

	End Function

	'Aggiunge l'iva e restituisce il risultato
	Public Overridable Function AggiungiIva(ByVal dPrezzo As Decimal, ByVal lCodIva As Integer) As Decimal
		Try
			' Only the tax part goes through ArrDbl with the amount decimals. For example, 100 at
			' a rate of 22 gives 100 + 22 = 122.
			Return dPrezzo + CLN__STD.ArrDbl((dPrezzo * Me.AliquotaIva(lCodIva)) / 100, oApp.NDecImporti)
		Catch Err As Exception
			If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			' When an error is not rethrown, the caller gets 0, not the original price.
			Return 0
		End Try
	End Function

	'Scorpora L'Iva e ritorna il prezzo iva esclusa
	Public Overridable Function ScorporaIva(ByVal dPrezzo As Decimal, ByVal lCodIva As Integer, ByRef dIva As Decimal) As Decimal

		Dim dAliquota As Decimal
		' The decimals come from TrovaNdec(0) and are used for both the price and the net value.
		Dim nDec As Integer = oCldComm.TrovaNdec(0)
		Dim dValNoIva As Decimal

		Try

			dAliquota = Me.AliquotaIva(lCodIva)

			' With a zero rate, the price is returned unchanged, without ArrDbl, and dIva is set
			' to 0.
			If dAliquota = 0 Then
				dValNoIva = dPrezzo
				dIva = 0
			Else
				dPrezzo = CLN__STD.ArrDbl(dPrezzo, nDec)
				dValNoIva = CLN__STD.ArrDbl((dPrezzo * 100) / (100 + dAliquota), nDec)
				' dIva is taken as the difference, so the net value plus dIva always equals the
				' processed price. For example, 122 at a rate of 22 gives 100 net and 22 VAT.
				dIva = dPrezzo - dValNoIva
			End If

			Return dValNoIva

		Catch Err As Exception
			If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			Return 0
		End Try
	End Function

	''' <summary>
	''' Does nothing unless FRIENDLY is set. Otherwise the work is delegated entirely to
	''' oCldComm.AttivaModuliFriendly.
	''' </summary>
	Public Overridable Sub AttivaModuliFriendly()
		Try
			If Not FRIENDLY Then Exit Sub
			oCldComm.AttivaModuliFriendly()
		Catch Err As Exception
			If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
		End Try
	End Sub

End Class
