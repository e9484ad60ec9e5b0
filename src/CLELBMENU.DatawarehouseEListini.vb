Partial Public Class CLELBMENU
    Inherits CLE__BASN

    ''' <summary>
    ''' Every loader here follows the same pattern: it returns True after the data layer fills ds.
    ''' On error it either throws NTSException or raises a remote event; in the second case the
    ''' function falls through and returns False.
    ''' </summary>
    Public Overridable Function GetTabdwim(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal nTipoScenario As Integer, ByVal bSoloCod As Boolean, ByRef ds As DataSet) As Boolean
        ' Both nTipoScenario and bSoloCod go to the data layer unchanged and are not checked here.
        ' Because ds is ByRef, the data layer may fill the caller's DataSet or assign a new one,
        ' and the caller sees either result.
        Try
            oCldComm.GetTabdwim(strDitta, lCoddwim, nTipoScenario, bSoloCod, ds)
            Return True
        Catch ex As Exception
            ' GestErrorCallThrow decides how the failure reaches the caller. Both branches build
            ' the same message from GestError with oApp.InfoError; only the delivery differs.
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
            Else
                ' Nothing is rethrown after the event is raised, so execution leaves the Catch and
                ' the function ends with its default value, False.
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' This follows the same pass-through pattern as GetTabdwim, keyed only by company and
    ''' lCoddwim. It adds no checks of its own, so an invalid lCoddwim is left to the data layer.
    ''' </summary>
    Public Overridable Function GetDwselect(ByVal strDitta As String, ByVal lCoddwim As Integer, ByRef ds As DataSet) As Boolean
        Try
            oCldComm.GetDwselect(strDitta, lCoddwim, ds)
            Return True
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' This has the same shape as GetDwselect. The company and lCoddwim pair is forwarded
    ''' unchanged, and ds receives whatever the data layer loads for the filters.
    ''' </summary>
    Public Overridable Function CaricaFiltri(ByVal strDitta As String, ByVal lCoddwim As Integer, ByRef ds As DataSet) As Boolean
        Try
            oCldComm.CaricaFiltri(strDitta, lCoddwim, ds)
            Return True
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' This is the same pass-through loader keyed by company and lCoddwim. It returns True once the
    ''' data-layer call completes without raising.
    ''' </summary>
    Public Overridable Function CaricaCalc(ByVal strDitta As String, ByVal lCoddwim As Integer, ByRef ds As DataSet) As Boolean
        Try
            oCldComm.CaricaCalc(strDitta, lCoddwim, ds)
            Return True
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' This follows the identical loader pattern. Any exception from the data layer, including one
    ''' raised while ds is only partly filled, goes through the shared error handling below.
    ''' </summary>
    Public Overridable Function GetDwselvis(ByVal strDitta As String, ByVal lCoddwim As Integer, ByRef ds As DataSet) As Boolean
        Try
            oCldComm.GetDwselvis(strDitta, lCoddwim, ds)
            Return True
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Only this loader passes the extra flag bNonApplicaFiltro, unchanged, to the data layer
    ''' alongside the company and lCoddwim keys.
    ''' </summary>
    Public Overridable Function GetDwcrus(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal bNonApplicaFiltro As Boolean, ByRef ds As DataSet) As Boolean
        Try
            oCldComm.GetDwcrus(strDitta, lCoddwim, bNonApplicaFiltro, ds)
            Return True
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' This is the same pass-through loader keyed by company and lCoddwim.
    ''' </summary>
    Public Overridable Function GetDwlayoute(ByVal strDitta As String, ByVal lCoddwim As Integer, ByRef ds As DataSet) As Boolean
        Try
            oCldComm.GetDwlayoute(strDitta, lCoddwim, ds)
            Return True
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' This loader is keyed by strTipo instead of lCoddwim; strTipo is forwarded as given, with no
    ''' trimming or upper-casing.
    ''' </summary>
    Public Overridable Function GetTabaext(ByVal strDitta As String, ByVal strTipo As String, ByRef ds As DataSet) As Boolean
        Try
            oCldComm.GetTabaext(strDitta, strTipo, ds)
            Return True
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' This loader and the next five add strDataoraStoricoCarica as a third key next to company and
    ''' lCoddwim. The string goes to the data layer as received, with no date conversion here.
    ''' </summary>
    Public Overridable Function GetDwimsto(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean
        Try
            oCldComm.GetDwimsto(strDitta, lCoddwim, strDataoraStoricoCarica, ds)
            Return True
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' This is the same three-key pass-through as GetDwimsto.
    ''' </summary>
    Public Overridable Function GetDwselsto(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean
        Try
            oCldComm.GetDwselsto(strDitta, lCoddwim, strDataoraStoricoCarica, ds)
            Return True
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' This is the same three-key pass-through as GetDwimsto, forwarding the date-time string
    ''' unchanged.
    ''' </summary>
    Public Overridable Function CaricaDwfilsto(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean
        Try
            oCldComm.CaricaDwfilsto(strDitta, lCoddwim, strDataoraStoricoCarica, ds)
            Return True
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    Public Overridable Function CaricaDwcamsto(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean
        Try
            ' The data-layer member is spelled CaricaDwCamsto, but Visual Basic names are
            ' case-insensitive, so this resolves to the same member as CaricaDwcamsto would.
            oCldComm.CaricaDwCamsto(strDitta, lCoddwim, strDataoraStoricoCarica, ds)
            Return True
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' This is the same three-key pass-through as GetDwimsto.
    ''' </summary>
    Public Overridable Function GetDwsevsto(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean
        Try
            oCldComm.GetDwsevsto(strDitta, lCoddwim, strDataoraStoricoCarica, ds)
            Return True
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' This is the last of the loaders keyed by company, lCoddwim and the date-time string; it
    ''' follows the identical pattern.
    ''' </summary>
    Public Overridable Function GetDwlaysto(ByVal strDitta As String, ByVal lCoddwim As Integer, ByVal strDataoraStoricoCarica As String, ByRef ds As DataSet) As Boolean
        Try
            oCldComm.GetDwlaysto(strDitta, lCoddwim, strDataoraStoricoCarica, ds)
            Return True
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function

#Region " Costi di produzione "
    Public Overridable Function AggiornaListini(ByVal strDitta As String _
                                                , ByVal strCodart As String _
                                                , ByVal nCodvalu As Integer _
                                                , ByVal strDatavalidita As String _
                                                , ByVal nListino As Integer _
                                                , ByVal bQuant As Boolean _
                                                , ByVal dQuant As Decimal _
                                                , ByVal strDtinvigore As String _
                                                , ByVal nCodpdon As Integer _
                                                , ByVal nCodlavo As Integer _
                                                , ByVal nFase As Integer _
                                                , Optional ByVal strUnmis As String = "" _
                                                , Optional ByVal strNetto As String = "" _
                                                , Optional ByVal bSilent As Boolean = True _
                                                ) As Boolean

        ' dPrzLst holds the base price read once from the starting list. Every follow-on price for
        ' lists 2 to 8 is derived from it, never from a previously computed follow-on price.
        Dim dPrzLst As Decimal
        ' dPerqta is copied from the base row into each inserted list, unchanged.
        Dim dPerqta As Decimal
        Dim dPrezzoLst As Decimal
        ' bEsisteListini is set again for each list number by SelectLISTINIQ1. The zero-markup
        ' branch therefore tests the result for the current list only.
        Dim bEsisteListini As Boolean = False
        Dim bAggListinoConPercZero As Boolean = False
        Dim strArrot As String = ""
        Dim strUnmisIns As String = ""
        ' The net flag stays "N" unless the caller passes a non-blank strNetto.
        Dim strNettoIns As String = "N"
        Dim strNote As String = ""
        Dim strDatscad As String = ""
        ' One table object serves the ARTICO lookup, the base-price lookup and the SelectLISTINIQ1
        ' result for each list number in turn, so it is cleared between uses.
        Dim dttListini As New DataTable
        Dim dttTabpdon As New DataTable
        Dim nProgressivo As Integer = 2
        Dim nRiga As Integer = 0

        Try
            ' The rounding mode defaults to "E" when the company setting is absent, and it is
            ' compared with "E" when rounding each list.
            strArrot = UCase(oCldComm.GetSettingBusDitt(strDitta, "BSMGELAR", "OPZIONI", ".", "TipoArrotondamento", "E", " ", "E"))
            ' The stored setting goes through CBool, so the default "0" means lists with zero
            ' markup are skipped.
            bAggListinoConPercZero = CBool(oCldComm.GetSettingBusDitt(strDitta, "BSMGELAR", "OPZIONI", ".", "AggListinoConPercZero", "0", " ", "0"))
            ' With no unit given, the item's ar_unmis is used. An item code not found in ARTICO
            ' makes Rows(0) raise.
            If strUnmis.Trim = "" Then
                ' ValCodiceDb fills dttListini with the ARTICO row for strCodart. Only ar_unmis is
                ' read from it.
                oCldComm.ValCodiceDb(strCodart, strDitta, "ARTICO", "S", "", dttListini, "", "", "")
                strUnmisIns = CLN__STD.NTSCStr(dttListini.Rows(0).Item("ar_unmis"))
                ' The table is cleared here so that no ARTICO columns or rows are left when
                ' SelezionaNuovoPrezzo fills the same object.
                dttListini.Clear()
                dttListini.Dispose()
            Else
                strUnmisIns = strUnmis
            End If

            ' A value made only of spaces counts as blank, so the default "N" is kept.
            If strNetto.Trim <> "" Then
                strNettoIns = strNetto
            End If

            ' strUnmisIns holds the unit of measure here, and this same value is the unit key in
            ' every later lookup and insert.
            If Not oCldComm.SelezionaNuovoPrezzo(strDitta, strCodart, nCodvalu, _
                                        strDtinvigore, nListino, nCodlavo, strUnmisIns, nFase, dttListini) Then
                ' A missing base list stops the run, with no follow-on list written. With bSilent
                ' True (the default) no message is raised.
                If Not bSilent Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129231639595958580, "Non trovato listino di partenza.")))
                End If
                Return False
            Else
                ' Only the first returned row is used. Its price becomes the markup base, and its
                ' lc_perqta and lc_note are copied into every list this method inserts.
                dPrzLst = CLN__STD.NTSCDec(dttListini.Rows(0).Item("lc_prezzo"))
                dPerqta = CLN__STD.NTSCDec(dttListini.Rows(0).Item("lc_perqta"))
                strNote = CLN__STD.NTSCStr(dttListini.Rows(0).Item("lc_note"))
            End If
            dttListini.Clear()
            dttListini.Dispose()

            ' The TABPDON row is read once. The loop then reads tb_rica_2 to tb_rica_8 and
            ' tb_arro_2 to tb_arro_8 from this single row.
            oCldComm.ValCodiceDb(nCodpdon.ToString, strDitta, "TABPDON", "N", "", dttTabpdon, "", "", "")
            nProgressivo = 2

            ' The follow-on list numbers are fixed at 2 to 8, whatever nListino is; nListino only
            ' selects the starting list.
            For nProgressivo = 2 To 8
                ' Lists 2 to 8 take their markup tb_rica_n and rounding step tb_arro_n from the
                ' TABPDON row of nCodpdon. A zero markup skips the list unless
                ' AggListinoConPercZero is set. Because of Rows(0), a TABPDON code that is not
                ' found raises and ends in the Catch.
                If Not bAggListinoConPercZero And CLN__STD.NTSCDec(dttTabpdon.Rows(0).Item("tb_rica_" & CStr(nProgressivo))) = 0 Then
                Else
                    ' ricerco eventuali listini successivi (lcr*) che devono essere sostituiti perchè ricalcolati
                    '
                    bEsisteListini = oCldComm.SelectLISTINIQ1(strDitta, strCodart, nCodvalu, strDatavalidita, nProgressivo, nCodlavo, strUnmisIns, nFase, dttListini)
                    ' When SelectLISTINIQ1 finds nothing, no existing row is updated, but a new
                    ' list can still be inserted below.
                    If bEsisteListini Then
                        For nRiga = 0 To dttListini.Rows.Count - 1
                            '
                            ' disabilito quello che causerebbe sovrapposizioni di date (situazione di errore SQL)
                            If CDate(dttListini.Rows(nRiga).Item("lc_datagg")) < DateAdd("d", -1, strDatavalidita) Then
                                ' Each update is keyed by the row's lc_progr and receives the new
                                ' validity date.
                                oCldComm.UpdateLISTINIQ1(strDitta, strDatavalidita, CLN__STD.NTSCInt(dttListini.Rows(nRiga).Item("lc_progr")))
                            End If
                        Next
                    End If

                    ' This test is reached either because the markup is non-zero or because
                    ' AggListinoConPercZero allows a zero markup through the skip test above.
                    If CLN__STD.NTSCDec(dttTabpdon.Rows(0).Item("tb_rica_" & CStr(nProgressivo))) <> 0 Then
                        ' The follow-on price is the base price plus tb_rica_n percent, rounded to
                        ' the currency's unit-price decimals. For example, base 10.00 with markup
                        ' 25 gives 12.50.
                        dPrezzoLst = CLN__STD.ArrDbl(dPrzLst + ((dPrzLst * CLN__STD.NTSCDec(dttTabpdon.Rows(0).Item("tb_rica_" & CStr(nProgressivo)))) / 100), oCldComm.TrovaNdecSuPrzUn(nCodvalu))
                        ' A rounding step of zero leaves the price at its markup value, rounded
                        ' only to the currency decimals. It also prevents a division by zero in
                        ' the checks below.
                        If CLN__STD.NTSCDec(dttTabpdon.Rows(0).Item("tb_arro_" & CStr(nProgressivo))) <> 0 Then
                            ' Rounding applies only when the price is not already a multiple of
                            ' the step tb_arro_n. Fix truncates the quotient, and with mode "E"
                            ' one more step is added: 12.50 with step 0.20 gives 62.5, then 62,
                            ' then 63, so the price becomes 12.60.
                            If (dPrezzoLst / CLN__STD.NTSCDec(dttTabpdon.Rows(0).Item("tb_arro_" & CStr(nProgressivo)))) <> Fix(dPrezzoLst / CLN__STD.NTSCDec(dttTabpdon.Rows(0).Item("tb_arro_" & CStr(nProgressivo)))) Then
                                Dim dMultp As Decimal
                                dMultp = Fix(dPrezzoLst / CLN__STD.NTSCDec(dttTabpdon.Rows(0).Item("tb_arro_" & CStr(nProgressivo))))
                                ' With any mode other than "E", dMultp is already a whole number
                                ' after Fix, so ArrDbl leaves it unchanged and the price is
                                ' rounded down to the step. For example, 12.50 with step 0.20
                                ' gives 62, so the price is 12.40.
                                If strArrot = "E" Then
                                    dMultp = dMultp + 1
                                Else
                                    dMultp = CLN__STD.ArrDbl(dMultp, 0)
                                End If
                                ' The stepped price is rounded again to the currency's unit-price
                                ' decimals, so a step finer than those decimals cannot add extra
                                ' digits.
                                dPrezzoLst = CLN__STD.ArrDbl(dMultp * CLN__STD.NTSCDec(dttTabpdon.Rows(0).Item("tb_arro_" & CStr(nProgressivo))), oCldComm.TrovaNdecSuPrzUn(nCodvalu))
                            End If
                        End If
                        ' The value SelectLISTINIQ2 returns for this list number, unit, phase and
                        ' validity date is passed to InsertLISTINI as the new row's strDatscad.
                        strDatscad = oCldComm.SelectLISTINIQ2(strDitta, strCodart, nCodlavo, 0, nCodvalu, 0, nProgressivo, strDatavalidita, 0, strUnmisIns, nFase, 0)
                        ' An existing list for the same key and date is never overwritten. Only
                        ' missing lists are inserted, with a quantity range from 0 to 9999999999.
                        If Not oCldComm.ListinoGiaPresente(strDitta, strCodart, nCodlavo, 0, nProgressivo, nCodvalu, 0, strDatavalidita, 0, nFase, 0) Then
                            ' The insert uses the follow-on price, the base row's lc_perqta and
                            ' note, the resolved unit and net flag, and nFase, with the list
                            ' number nProgressivo.
                            oCldComm.InsertLISTINI(strDitta, strCodart, nCodlavo, 0, nCodvalu, 0, nProgressivo, strDatavalidita, " ", dPrezzoLst, strDatscad, 0, 9999999999D, dPerqta, strUnmisIns, strNote, strNettoIns, nFase, 0)
                        End If
                    Else
                        ' This branch is reached only with AggListinoConPercZero set and a zero
                        ' markup. The base price is copied unchanged, and only when follow-on
                        ' lists already existed for this list number.
                        If bEsisteListini Then
                            ' No percentage or rounding step is applied here, so the new list
                            ' carries exactly the base price.
                            dPrezzoLst = dPrzLst
                            ' The scadenza is obtained the same way as in the non-zero-markup
                            ' branch, so both kinds of inserted list are handled alike.
                            strDatscad = oCldComm.SelectLISTINIQ2(strDitta, strCodart, nCodlavo, 0, nCodvalu, 0, nProgressivo, strDatavalidita, 0, strUnmisIns, nFase, 0)
                            If Not oCldComm.ListinoGiaPresente(strDitta, strCodart, nCodlavo, 0, nProgressivo, nCodvalu, 0, strDatavalidita, 0, nFase, 0) Then
                                oCldComm.InsertLISTINI(strDitta, strCodart, nCodlavo, 0, nCodvalu, 0, nProgressivo, strDatavalidita, " ", dPrezzoLst, strDatscad, 0, 9999999999D, dPerqta, strUnmisIns, strNote, strNettoIns, nFase, 0)
                            End If
                        End If
                    End If
                End If

            Next

            ' True means the loop finished. It does not mean any list was inserted: with every
            ' markup zero and AggListinoConPercZero off, nothing is written.
            Return True

        Catch ex As Exception
            ' On the remote-event path the function ends without an explicit Return, so it yields
            ' False after the Finally block runs.
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, , oApp.InfoError)))
            End If
        Finally
            ' Both tables are released here on every path, including the early Return False and
            ' errors.
            dttListini.Clear()
            ' dttListini was already disposed on the normal paths. Clearing and disposing it again
            ' here covers exits that happen before those earlier calls run.
            dttListini.Dispose()
            dttTabpdon.Clear()
            dttTabpdon.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns a list number: the destination's dd_listino when lDestdiv is non-zero and found,
    ''' otherwise the customer's an_listino. For example, lDestdiv 0 and a customer with an_listino
    ''' 3 gives 3, while a found destination with dd_listino 0 gives 0 and skips the customer.
    ''' </summary>
    Public Overridable Function RitornaListinoDaAnagraDestdiv(ByVal strDitta As String, ByVal lConto As Integer, ByVal lDestdiv As Integer) As Integer
        ' -9999 marks that no list has been found yet. When the destination row exists, its
        ' dd_listino is kept even if it is 0. The lookup falls back to the customer only when
        ' lDestdiv is 0 or its row is missing.
        Dim nListino As Integer = -9999
        ' One table serves both lookups. The second lookup runs only when nListino is still -9999,
        ' which after a non-zero lDestdiv normally means the DESTDIV lookup returned no row.
        Dim dttTemp As New DataTable
        Try
            If lDestdiv <> 0 Then
                ' lConto is passed as an extra argument next to the destination code in this
                ' lookup.
                ocldBase.ValCodiceDb(lDestdiv.ToString, strDitta, "DESTDIV", "N", "", dttTemp, lConto.ToString, "", "")
                If dttTemp.Rows.Count > 0 Then
                    nListino = CLN__STD.NTSCInt(dttTemp.Rows(0).Item("dd_listino"))
                End If
            End If
            If nListino = -9999 Then
                ' This is the customer fallback, and a customer that is not found yields list 0.
                ' When an error is handled by remote event instead of a throw, the method returns
                ' -9999.
                ocldBase.ValCodiceDb(lConto.ToString, strDitta, "ANAGRA", "N", "", dttTemp, "", "", "")
                ' Because this branch follows a DESTDIV lookup that usually found no row, a row
                ' counted here normally comes from ANAGRA.
                If dttTemp.Rows.Count > 0 Then
                    nListino = CLN__STD.NTSCInt(dttTemp.Rows(0).Item("an_listino"))
                Else
                    nListino = 0
                End If
            End If

        Catch ex As Exception
            ' With GestErrorCallThrow set, the caller gets an NTSException and no list number.
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, , oApp.InfoError)))
            End If

        End Try
        ' The return sits outside the Try, so the handled-by-event path still reaches it, carrying
        ' -9999 or whatever value was set before the failure.
        Return nListino
    End Function

    Public Overridable Function WriPriana2CG(ByVal strDitta As String _
                                             , ByVal strDescrMsg As String _
                                             , ByVal nEscomp As Integer _
                                             , ByVal strDatregCG As String _
                                             , ByVal lNumregCG As Integer _
                                             , ByVal nRigaCG As Integer _
                                             , ByRef dttCa2 As DataTable _
                                             , ByVal dImporto As Decimal _
                                             , ByVal nCodcaca As Integer _
                                             , ByVal lContoCG As Integer _
                                             , ByVal strDarave As String _
                                             , ByVal nContropCa As Integer _
                                             , ByVal nCodcena As Integer _
                                             , ByVal strLinea As String _
                                             , ByVal lCommeca As Integer _
                                             , ByVal nCoddivi As Integer _
                                             , ByVal lCodstab As Integer _
                                             , ByVal lCodcli As Integer _
                                             , ByVal strCodart As String _
                                             , ByVal nFaseart As Integer _
                                             , ByVal strDatini As String _
                                             , ByVal strDatfin As String _
                                             , ByVal strIntegr As String _
                                             , ByVal dQta As Decimal _
                                             , ByRef strErr As String _
                                             , Optional ByVal lContoCa As Integer = 0 _
                                             , Optional ByVal lContropCa As Integer = 0 _
                                             , Optional ByVal strOrigine As String = "C" _
                                             , Optional ByVal bChiusureAnnuali As Boolean = False) As Boolean

        ' dttCa2 and strErr are ByRef here, so anything assigned to them during the delegated call
        ' reaches this method's caller.
        Try
            ' The shorter signature stays usable: every argument passes through unchanged, and " "
            ' and 0 are added as the two trailing values.
            Return Me.WriPriana2CG(strDitta, strDescrMsg, nEscomp, strDatregCG, lNumregCG, nRigaCG, dttCa2, dImporto, nCodcaca, lContoCG, strDarave, nContropCa, _
                                             nCodcena, strLinea, lCommeca, nCoddivi, lCodstab, lCodcli, strCodart, nFaseart, strDatini, strDatfin, _
                                             strIntegr, dQta, strErr, lContoCa, lContropCa, strOrigine, bChiusureAnnuali, " ", 0)
        Catch ex As Exception
            ' The call above is wrapped like the loaders. If the delegated call raises, this
            ' method either rethrows as NTSException or raises a remote event and returns False.
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function

#End Region

End Class
