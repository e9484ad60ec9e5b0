' Applies "buy M, pay N" promotions to the document lines in oPromozioni.dttEc by turning chosen
' lines, or parts split off them, into free lines of type "M". CalcolaPromozioni_MxNmisto handles
' several articles together: it leaves out articles flagged by
' CalcolaPromozioni_MxNBloccoMovQtaLotto, works out how many units are free, and hands them out
' starting from the cheapest lines. CalcolaPromozioni_MxNstessoArticoloApplica hands out a free
' quantity it is given across the lines of one article, and calls itself again when needed. Both
' rely on CalcolaPromozioni_MxN_DeterminaPrezzoOmaggio to price each free line. Both split a line
' the same way: they copy the row, give the copy a new ec_riga, and scale ec_colli between the two
' rows.
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLDCONFIG
Imports SytaVan.CLE__APP
Imports SytaVan.CLE__CLN
Imports SytaVan.CLU_STRUCT

Partial Public Class CLELBMENU
	Inherits CLE__BASN

	'CALCOLO PROMOZIONI: PROMOZIONI PER IMPONIBILE OMAGGIO AFFIANCATO
	Public Overridable Sub CalcolaPromozioni_MxNstessoArticoloApplica(ByVal dDaOmaggiare As Decimal, ByVal dtrRow() As DataRow, ByVal strCurrentCodart As String, ByVal dtrPromo As DataRow, ByVal oPromozioni As NTSPromozioni)
		' Hands out dDaOmaggiare free units over the dtrRow lines whose ec_codart is
		' strCurrentCodart. Lines are freed whole while they fit in the amount still to give. The
		' first line that does not fit is split, and the method ends there. A second pass, and a
		' recursive call, cover what a first pass could not place.
		Dim dtrRigaOmaggio As DataRow = Nothing
		Dim dtrRigaMaggiore As DataRow = Nothing
		Dim dtrRiga As DataRow
		Dim dQuantSpezzare As Decimal
		Dim dtrRigaOmaggi As DataRow
		Dim dtrRigaOmaggiSpezzare() As DataRow
		Dim i As Integer
		Dim dQuantRigaOmaggio As Decimal
		Dim dtrRigaOmaggioSpezzare As DataRow
		Dim dtrRigaOmaggioSpezzareMaggiore() As DataRow
		Try
			'provo a cercare sulle righe mmg, se esiste una riga con la quant da omaggiare, 
			'modifico la riga quella riga e aggiorno solo il tb_promoz
			For Each dtrRiga In dtrRow
				If NTSCStr(dtrRiga("ec_codart")) <> strCurrentCodart Then Continue For
				' Lines already freed ("M") and lines with xxo_exomaggiomxn = "N" are never
				' touched by this first pass.
				If NTSCStr(dtrRiga("xxo_exomaggiomxn")) = "N" OrElse NTSCStr(dtrRiga("ec_tiporiga")) = "M" Then Continue For
				If dDaOmaggiare = 0 Then Exit Sub
				' A line that fits is freed whole. For example, with 5 units to give, a line of 3
				' is freed and 2 units are left for the lines after it.
				If NTSCDec(dtrRiga("ec_quant")) <= dDaOmaggiare Then

					Call CalcolaPromozioni_MxN_DeterminaPrezzoOmaggio(dtrRiga, dtrPromo, oPromozioni)

					If oPromozioni.Parametri.lCodivaOmaggi <> 0 Then dtrRiga("ec_codiva") = oPromozioni.Parametri.lCodivaOmaggi
					dtrRiga("ec_tiporiga") = "M"

					Call CalcolaPromozioni_AggiornaPromozioneDiRigaOut(NTSCInt(dtrPromo("tb_codrepr")), dtrRiga)
					dDaOmaggiare -= NTSCDec(dtrRiga("ec_quant"))
				Else
					'diminuisco la quantita e creo riga mancante da omaggiare

					oPromozioni.dttEc.Rows.Add()
					' The new row is a full copy of the line being split, so it keeps the article,
					' the prices and the other columns until the lines below change them.
					dtrRigaOmaggi = oPromozioni.dttEc.Rows(oPromozioni.dttEc.Rows.Count - 1)
					dtrRigaOmaggi.ItemArray = dtrRiga.ItemArray

					dQuantSpezzare = NTSCDec(dtrRiga("ec_quant"))
					' ec_colli is scaled before ec_quant is overwritten, because the ratio uses
					' the old quantity. For example, colli 4, quant 10 and 3 free units leave
					' 4/10*7 = 2.8 on the paid line, rounded to oApp.NDecQta.
					If Not oPromozioni.Parametri.bDaGPV Then dtrRiga("ec_colli") = ArrDbl(NTSCDec(dtrRiga("ec_colli")) / NTSCDec(dtrRiga("ec_quant")) * (NTSCDec(dtrRiga("ec_quant")) - dDaOmaggiare), oApp.NDecQta)
					dtrRiga("ec_quant") = dQuantSpezzare - dDaOmaggiare

					dtrRigaOmaggiSpezzare = oPromozioni.dttEc.Select("MAX(ec_riga) = ec_riga")
					' The selection runs after the copy has been added, but the copy still carries
					' the source's ec_riga, so the maximum is still the highest existing line
					' number. The increment then puts the new line after all of them.
					dtrRigaOmaggi("ec_riga") = NTSCInt(dtrRigaOmaggiSpezzare(0)("ec_riga")) + oPromozioni.Parametri.nIncremContatoreRiga
					' At this point the copy still holds the full source quantity, so with the
					' example above it gets 4/10*3 = 1.2 colli.
					If Not oPromozioni.Parametri.bDaGPV Then dtrRigaOmaggi("ec_colli") = ArrDbl(NTSCDec(dtrRigaOmaggi("ec_colli")) / NTSCDec(dtrRigaOmaggi("ec_quant")) * dDaOmaggiare, oApp.NDecQta)
					dtrRigaOmaggi("ec_quant") = dDaOmaggiare

					Call CalcolaPromozioni_MxN_DeterminaPrezzoOmaggio(dtrRigaOmaggi, dtrPromo, oPromozioni)

					If Not oPromozioni.Parametri.bDaOfferta Then
						dtrRigaOmaggi("ec_codrepc") = oPromozioni.Parametri.strCodRepc
						dtrRigaOmaggi("ec_opnome") = oApp.User.Nome
					End If

					If oPromozioni.Parametri.lCodivaOmaggi <> 0 Then dtrRigaOmaggi("ec_codiva") = oPromozioni.Parametri.lCodivaOmaggi
					dtrRigaOmaggi("ec_tiporiga") = "M"
					Call CalcolaPromozioni_MxNSpezza_AggiornaTcoMatricole(oPromozioni, dtrRiga, dtrRigaOmaggi)

					Call CalcolaPromozioni_AggiornaPromozioneDiRigaOut(NTSCInt(dtrPromo("tb_codrepr")), dtrRigaOmaggi)

					Call CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(dtrPromo("tb_codrepr")), dtrRiga)
					Call CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(dtrPromo("tb_codrepr")), dtrRigaOmaggi)

					' After a split the whole remaining quantity has been placed, so nothing is
					' left to hand out.
					Exit Sub
				End If
			Next dtrRiga

			'se nessuna riga ha la quant uguale da omaggiare cerco una riga maggiore  che sia piu vicina alla quant piena 
			For i = dtrRow.Length - 1 To 0 Step -1
				If dDaOmaggiare = 0 Then Exit Sub
				If NTSCStr(dtrRow(i)("ec_codart")) <> strCurrentCodart Then Continue For
				If NTSCStr(dtrRow(i)("ec_tiporiga")) = "M" Then Continue For

				If NTSCDec(dtrRow(i)("ec_quant")) = dDaOmaggiare Then
					Call CalcolaPromozioni_MxN_DeterminaPrezzoOmaggio(dtrRow(i), dtrPromo, oPromozioni)
					If oPromozioni.Parametri.lCodivaOmaggi <> 0 Then dtrRow(i)("ec_codiva") = oPromozioni.Parametri.lCodivaOmaggi
					dtrRow(i)("ec_tiporiga") = "M"
					Call CalcolaPromozioni_AggiornaPromozioneDiRigaOut(NTSCInt(dtrPromo("tb_codrepr")), dtrRow(i))

					Exit Sub
				End If
				' dtrRigaMaggiore ends as the largest line still smaller than the remaining
				' quantity. For example, with 5 to give and lines of 2, 4 and 7, it is the line of
				' 4.
				If dDaOmaggiare > NTSCDec(dtrRow(i)("ec_quant")) AndAlso (dtrRigaMaggiore Is Nothing OrElse NTSCDec(dtrRigaMaggiore("ec_quant")) < NTSCDec(dtrRow(i)("ec_quant"))) Then
					dtrRigaMaggiore = dtrRow(i)
				End If
				' dtrRigaOmaggio ends as the smallest line larger than the remaining quantity. In
				' the same example it is the line of 7, which is used only when no smaller line
				' exists.
				If dDaOmaggiare < NTSCDec(dtrRow(i)("ec_quant")) AndAlso (dtrRigaOmaggio Is Nothing OrElse NTSCDec(dtrRigaOmaggio("ec_quant")) > NTSCDec(dtrRow(i)("ec_quant"))) Then
					dtrRigaOmaggio = dtrRow(i)
				End If
			Next i

			' Freeing the largest smaller line marks it "M", and the recursive call then skips it.
			' Each nested call therefore has one line fewer to choose from, so the recursion ends.
			If Not dtrRigaMaggiore Is Nothing Then
				Call CalcolaPromozioni_MxN_DeterminaPrezzoOmaggio(dtrRigaMaggiore, dtrPromo, oPromozioni)
				If oPromozioni.Parametri.lCodivaOmaggi <> 0 Then dtrRigaMaggiore("ec_codiva") = oPromozioni.Parametri.lCodivaOmaggi
				dtrRigaMaggiore("ec_tiporiga") = "M"
				Call CalcolaPromozioni_AggiornaPromozioneDiRigaOut(NTSCInt(dtrPromo("tb_codrepr")), dtrRigaMaggiore)
				dDaOmaggiare -= NTSCDec(dtrRigaMaggiore("ec_quant"))

				'ricorsivamente trovo le righe dopo essere pulite e applicare la promozione
				Call CalcolaPromozioni_MxNstessoArticoloApplica(dDaOmaggiare, dtrRow, strCurrentCodart, dtrPromo, oPromozioni)
				Exit Sub
			ElseIf Not dtrRigaOmaggio Is Nothing Then

				'Alcune riche non erano stampabili in quanto contenevano degli sconti.
				'quindi spezzo una riga e ne metto una parte a 0
				oPromozioni.dttEc.Rows.Add()
				dtrRigaOmaggioSpezzare = oPromozioni.dttEc.Rows(oPromozioni.dttEc.Rows.Count - 1)
				dtrRigaOmaggioSpezzare.ItemArray = dtrRigaOmaggio.ItemArray

				dQuantRigaOmaggio = NTSCDec(dtrRigaOmaggio("ec_quant"))
				If Not oPromozioni.Parametri.bDaGPV Then dtrRigaOmaggio("ec_colli") = ArrDbl(NTSCDec(dtrRigaOmaggio("ec_colli")) / NTSCDec(dtrRigaOmaggio("ec_quant")) * (NTSCDec(dtrRigaOmaggio("ec_quant")) - dDaOmaggiare), oApp.NDecQta)
				dtrRigaOmaggio("ec_quant") = dQuantRigaOmaggio - dDaOmaggiare

				dtrRigaOmaggioSpezzareMaggiore = oPromozioni.dttEc.Select("MAX(ec_riga) = ec_riga")
				dtrRigaOmaggioSpezzare("ec_riga") = NTSCInt(dtrRigaOmaggioSpezzareMaggiore(0)("ec_riga")) + oPromozioni.Parametri.nIncremContatoreRiga
				If Not oPromozioni.Parametri.bDaGPV Then dtrRigaOmaggioSpezzare("ec_colli") = ArrDbl(NTSCDec(dtrRigaOmaggioSpezzare("ec_colli")) / NTSCDec(dtrRigaOmaggioSpezzare("ec_quant")) * dDaOmaggiare, oApp.NDecQta)
				dtrRigaOmaggioSpezzare("ec_quant") = dDaOmaggiare

				Call CalcolaPromozioni_MxN_DeterminaPrezzoOmaggio(dtrRigaOmaggioSpezzare, dtrPromo, oPromozioni)

				If Not oPromozioni.Parametri.bDaOfferta Then
					dtrRigaOmaggioSpezzare("ec_codrepc") = oPromozioni.Parametri.strCodRepc
					dtrRigaOmaggioSpezzare("ec_opnome") = oApp.User.Nome
				End If

				If oPromozioni.Parametri.lCodivaOmaggi <> 0 Then dtrRigaOmaggioSpezzare("ec_codiva") = oPromozioni.Parametri.lCodivaOmaggi
				dtrRigaOmaggioSpezzare("ec_tiporiga") = "M"
				Call CalcolaPromozioni_MxNSpezza_AggiornaTcoMatricole(oPromozioni, dtrRigaOmaggio, dtrRigaOmaggioSpezzare)

				Call CalcolaPromozioni_AggiornaPromozioneDiRigaOut(NTSCInt(dtrPromo("tb_codrepr")), dtrRigaOmaggioSpezzare)

				Call CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(dtrPromo("tb_codrepr")), dtrRigaOmaggio)
				Call CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(dtrPromo("tb_codrepr")), dtrRigaOmaggioSpezzare)
			End If

		Catch Err As Exception
			' Depending on GestErrorCallThrow, the error is either rethrown wrapped in an
			' NTSException or raised as a remote event, and in that second case the method simply
			' returns.
			If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
			Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
		End Try
	End Sub

	''' <summary>
	''' Applies the promotion to all printable lines of the eligible articles together, freeing
	''' whole groups of units starting from the cheapest lines. It returns True when it runs to the
	''' end, including when no article is eligible. It returns False only when an exception is
	''' raised as a remote event instead of being thrown.
	''' </summary>
	Public Overridable Function CalcolaPromozioni_MxNmisto(ByVal dtrPromo As DataRow, ByRef dtrRow() As DataRow, ByVal oPromozioni As NTSPromozioni) As Boolean
		Dim bTrovatoMaggiore As Boolean = False
		Dim dQuantDaScalare As Decimal
		Dim dQuantTotaleArticoli As Decimal = 0
		Dim dQuantVendibile As Decimal
		Dim dQuantDaOmaggiare As Decimal
		Dim dQuantDaOmaggiareTotale As Decimal
		Dim dQuantRiga As Decimal
		Dim dtrPromozione As DataRow
		Dim dtrRowStampa() As DataRow
		Dim dtrRigaOmaggioSpezzare As DataRow
		Dim dtrRigaOmaggioSpezzareMaggiore() As DataRow
		Dim dtrRigaScala As DataRow
		Dim strArticoli As String = ""
		Dim i As Integer
		Dim nRiga As Integer
		Try
			dtrPromozione = dtrPromo

			'ciclo le righe e faccio un ciclo che verifica che i rimanenti articoli siano validi.
			For nRiga = 0 To dtrRow.Length - 1
				' Articles for which CalcolaPromozioni_MxNBloccoMovQtaLotto returns True are left
				' out of the list, so none of their lines are selected.
				If CalcolaPromozioni_MxNBloccoMovQtaLotto(NTSCStr(dtrRow(nRiga)("ec_codart")), oPromozioni) Then Continue For

				strArticoli &= CStrSQL(dtrRow(nRiga)("ec_codart")) & ", "
			Next nRiga
			If strArticoli.Length = 0 Then
				CalcolaPromozioni_MxNmisto = True
				Exit Function
			End If
			' This drops the trailing ", " added after the last quoted code. Codes repeated in
			' dtrRow stay repeated in the IN list, which does not change the selection.
			strArticoli = strArticoli.Remove(strArticoli.Length - 2)

			' Only lines with ec_stasino = 'S' count. Sorting by descending price, then by line
			' number, puts the cheapest lines at the end of the array.
			dtrRowStampa = oPromozioni.dttEc.Select("ec_codart IN (" & strArticoli & ") AND ec_stasino = 'S'", "ec_prezzo DESC, ec_riga")
			For Each dtrRigaScala In dtrRowStampa
				dQuantDaScalare += NTSCDec(dtrRigaScala("ec_quant"))
			Next dtrRigaScala

			dQuantVendibile = NTSCDec(dtrPromozione("tb_quantm")) - NTSCDec(dtrPromozione("tb_quantn"))
			' This gives the number of complete groups of tb_quantm units, times tb_quantm -
			' tb_quantn. For example, with tb_quantm 3, tb_quantn 2 and 7 units, Floor(7/3) = 2
			' groups, so 2 units are free.
			dQuantDaOmaggiareTotale = Math.Floor(dQuantDaScalare * dQuantVendibile / NTSCDec(dtrPromozione("tb_quantm")) / dQuantVendibile) * dQuantVendibile
			dQuantDaOmaggiare = dQuantDaOmaggiareTotale
			' Discounts are cancelled on the selected lines only when some unit is free.
			If dQuantDaOmaggiare >= 1 Then
				For Each dtrRigaScala In dtrRowStampa : Call CalcolaPromozioni_AnnullaScontiRiga(dtrPromo, dtrRigaScala) : Next
			End If
			'la quantita pi grande sempre in base alla promozione la metto a zero e creo riga omaggio, qunatita avanzata se sar possibile la spezzo
			For i = dtrRowStampa.Length - 1 To 0 Step -1
				' The loop runs from the end of the array, so the cheapest lines are freed first.
				If dQuantDaOmaggiare = 0 Then Exit For
				' CalcolaPromozioni_CheckMaxPerDocu can stop the giving part-way. bTrovatoMaggiore
				' is set only once at least one line has passed that check.
				If Not CalcolaPromozioni_CheckMaxPerDocu(dQuantTotaleArticoli, dtrPromo, dtrRowStampa, i, oPromozioni) Then Exit For
				bTrovatoMaggiore = True

				If NTSCDec(dtrRowStampa(i)("ec_quant")) <= dQuantDaOmaggiare Then

					Call CalcolaPromozioni_MxN_DeterminaPrezzoOmaggio(dtrRowStampa(i), dtrPromo, oPromozioni)

					If oPromozioni.Parametri.lCodivaOmaggi <> 0 Then dtrRowStampa(i)("ec_codiva") = oPromozioni.Parametri.lCodivaOmaggi
					dtrRowStampa(i)("ec_tiporiga") = "M"

					Call CalcolaPromozioni_AggiornaPromozioneDiRigaOut(NTSCInt(dtrPromo("tb_codrepr")), dtrRowStampa(i))
					dQuantDaOmaggiare -= NTSCDec(dtrRowStampa(i)("ec_quant"))
				Else
					'diminuisco la quantita e creo riga mancante da omaggiare

					oPromozioni.dttEc.Rows.Add()
					dtrRigaOmaggioSpezzare = oPromozioni.dttEc.Rows(oPromozioni.dttEc.Rows.Count - 1)
					dtrRigaOmaggioSpezzare.ItemArray = dtrRowStampa(i).ItemArray

					dQuantRiga = NTSCDec(dtrRowStampa(i)("ec_quant"))
					If Not oPromozioni.Parametri.bDaGPV Then dtrRowStampa(i)("ec_colli") = ArrDbl(NTSCDec(dtrRowStampa(i)("ec_colli")) / NTSCDec(dtrRowStampa(i)("ec_quant")) * (NTSCDec(dtrRowStampa(i)("ec_quant")) - dQuantDaOmaggiare), oApp.NDecQta)
					dtrRowStampa(i)("ec_quant") = dQuantRiga - dQuantDaOmaggiare

					dtrRigaOmaggioSpezzareMaggiore = oPromozioni.dttEc.Select("MAX(ec_riga) = ec_riga")
					dtrRigaOmaggioSpezzare("ec_riga") = NTSCInt(dtrRigaOmaggioSpezzareMaggiore(0)("ec_riga")) + oPromozioni.Parametri.nIncremContatoreRiga
					If Not oPromozioni.Parametri.bDaGPV Then dtrRigaOmaggioSpezzare("ec_colli") = ArrDbl(NTSCDec(dtrRigaOmaggioSpezzare("ec_colli")) / NTSCDec(dtrRigaOmaggioSpezzare("ec_quant")) * dQuantDaOmaggiare, oApp.NDecQta)
					dtrRigaOmaggioSpezzare("ec_quant") = dQuantDaOmaggiare

					If Not oPromozioni.Parametri.bDaOfferta Then
						dtrRigaOmaggioSpezzare("ec_codrepc") = oPromozioni.Parametri.strCodRepc
						dtrRigaOmaggioSpezzare("ec_opnome") = oApp.User.Nome
					End If

					Call CalcolaPromozioni_MxN_DeterminaPrezzoOmaggio(dtrRigaOmaggioSpezzare, dtrPromo, oPromozioni)
					If oPromozioni.Parametri.lCodivaOmaggi <> 0 Then dtrRigaOmaggioSpezzare("ec_codiva") = oPromozioni.Parametri.lCodivaOmaggi
					dtrRigaOmaggioSpezzare("ec_tiporiga") = "M"

					Call CalcolaPromozioni_MxNSpezza_AggiornaTcoMatricole(oPromozioni, dtrRowStampa(i), dtrRigaOmaggioSpezzare)

					Call CalcolaPromozioni_AggiornaPromozioneDiRigaOut(NTSCInt(dtrPromo("tb_codrepr")), dtrRigaOmaggioSpezzare)

					' The split-off row is not in dtrRowStampa, so the final loop below would miss
					' it. That is why it is updated here directly.
					Call CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(dtrPromozione("tb_codrepr")), dtrRigaOmaggioSpezzare)
					' A split always places all the remaining free units.
					dQuantDaOmaggiare = 0
				End If
			Next i

			' Every selected line is refreshed, the paid ones included, but only when at least one
			' line was handled.
			If bTrovatoMaggiore Then
				'metto i rifarimanti a false
				For i = 0 To dtrRowStampa.Length - 1
					If Not CalcolaPromozioni_AggiornaPromozioneDiRiga(NTSCInt(dtrPromozione("tb_codrepr")), dtrRowStampa(i)) Then
						Continue For
					End If
				Next i
			End If

			dtrPromozione = Nothing
			CalcolaPromozioni_MxNmisto = True

		Catch Err As Exception
			If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
			Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
		End Try
	End Function

	''' <summary>
	''' Returns True only when bMovimQtaLotti is set and the article's first record, read by
	''' ValCodiceDb into dttArticoTabella, has ar_polriord "F" or an ar_minord above zero. In every
	''' other case it returns the default False.
	''' </summary>
	Public Overridable Function CalcolaPromozioni_MxNBloccoMovQtaLotto(ByVal strCodart As String, ByVal oPromozioni As NTSPromozioni) As Boolean
		Dim dttArticoTabella As DataTable
		Try
			If oPromozioni.Parametri.bMovimQtaLotti Then
				dttArticoTabella = New DataTable
				Dim strDescrArt As String = ""
				Me.oCldComm.ValCodiceDb(strCodart, oPromozioni.Parametri.strDitta, "ARTICO", "S", strDescrArt, dttArticoTabella)
				If dttArticoTabella.Rows.Count > 0 Then
					If NTSCStr(dttArticoTabella.Rows(0)("ar_polriord")) = "F" OrElse NTSCDec(dttArticoTabella.Rows(0)("ar_minord")) > 0 Then
						CalcolaPromozioni_MxNBloccoMovQtaLotto = True
						Exit Function
					End If
				End If
			End If

		Catch err As Exception
			If GestErrorCallThrow() Then Throw New NTSException(GestError(err, Me, , oApp.InfoError))
			Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(err, Me, , oApp.InfoError)))
		End Try
	End Function

	''' <summary>
	''' Prices a line that has just been freed. A fixed value (tb_valomg) takes precedence over a
	''' percentage (tb_sconto). When both are zero, the price is left as it is and only ec_stasino
	''' is set.
	''' </summary>
	Public Overridable Sub CalcolaPromozioni_MxN_DeterminaPrezzoOmaggio(ByVal dtrEc As DataRow, ByVal dtrPromo As DataRow, ByVal oPromozioni As NTSPromozioni)

		Try
			'prezzo ne devo prendere uno
			If NTSCDec(dtrPromo("tb_valomg")) = 0 AndAlso NTSCDec(dtrPromo("tb_sconto")) = 0 Then
				dtrEc("ec_stasino") = oPromozioni.Parametri.strStampaRigaOmaggi
			Else
				If NTSCDec(dtrPromo("tb_valomg")) <> 0 Then
					' The header in oPromozioni.dttEt.Rows(0) must exist. When its et_scorpo is
					' "S", the fixed value goes into ec_preziva; otherwise it goes into ec_prezzo,
					' and in both cases the six line discounts are cleared.
					If NTSCStr(oPromozioni.dttEt.Rows(0)("et_scorpo")) = "S" Then
						dtrEc("ec_preziva") = dtrPromo("tb_valomg")
					Else
						dtrEc("ec_prezzo") = dtrPromo("tb_valomg")
					End If
					dtrEc("ec_scont1") = 0
					dtrEc("ec_scont2") = 0
					dtrEc("ec_scont3") = 0
					dtrEc("ec_scont4") = 0
					dtrEc("ec_scont5") = 0
					dtrEc("ec_scont6") = 0
				ElseIf NTSCDec(dtrPromo("tb_sconto")) <> 0 Then
					dtrEc("ec_scontp") = NTSCDec(dtrPromo("tb_sconto"))
				End If
			End If


		Catch Err As Exception
			If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
			Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
		End Try
	End Sub

End Class
