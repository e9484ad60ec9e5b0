Imports SytaVan.CLN__STD
Imports SytaVan.CLD__BASE
Imports System.Data.Common
Imports SytaVan.CLN__STR
Imports SytaVan.CLE__APP
Imports SytaVan.CLN__TOOLS
Imports System.IO
Imports SytaVan.CLDLBMENU

Partial Public Class CLELBMENU
    Inherits CLE__BASN

#Region "Accorpamento filiali"
    ''' <summary>
    ''' Returns True when the picking was produced or when there was nothing to do: a type other
    ''' than W, or the file route with no ASC server directory. Returns False when a data-layer call
    ''' fails or the document head is not found. lIdpick = 0 asks for a new id. A non-zero lIdpick
    ''' reuses that id, and bAggiungiFile then decides whether to add to the existing picking or
    ''' replace it. bNonAggiungiBarcode skips the final barcode collection on the file route.
    ''' </summary>
    Public Overridable Function CreaPicking(ByVal strCaller As String, ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef lIdpick As Integer, Optional ByVal bAggiungiFile As Boolean = False, Optional ByVal bNonAggiungiBarcode As Boolean = False) As Boolean
        Dim tbNota As DataTable = New DataTable()
        Dim tbRighe As New DataTable
        Dim tbTmp As New DataTable
        Dim nTaglia As Integer, nRigaFile As Integer, nSub As Integer
        Dim strRagsoc1 As String
        Dim strRagsoc2 As String
        Dim strInd As String
        Dim strCap As String
        Dim strCitta As String
        Dim strBarcode As String
        Dim strPro As String
        Dim strLMS As String
        Dim strComando As String
        Dim strPathPick As String = ""
        Dim strErr As String = ""
        Dim bCreaPickGroupage As Boolean
        Dim bUsaNuovoPicking As Boolean = False
        Dim swPick As StreamWriter = Nothing
        Dim tbTestPic As New DataTable
        Dim tbMovPic As New DataTable
        Dim tbDitt As New DataTable
        Dim nRigaPick As Integer = 1
        Dim tbAna As New DataTable
        Dim bPrimo As Boolean = False

        Try

            ' Any other document type goes to the Else branch and returns True without creating a
            ' picking.
            If strTipork = "W" Then
                ' Route choice: with both module bits, or with neither, the setting
                ' UsaNuovoPicking decides, and a value of "N" selects the file route. With only
                ' the PICKING bit the database route is used; with only the PKGROUPAGE bit the
                ' file route is used.
                If (ModuliSupDittaDitt(strDitta) And EnumModuliExtraBit.PICKING) <> 0 AndAlso (ModuliExtDittaDitt(strDitta) And EnumModuliSupBit.PKGROUPAGE) <> 0 Then
                    ' Modulo Groupage acquistato
                    If oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "UsaNuovoPicking", "N", "", "N") = "N" Then bUsaNuovoPicking = True
                ElseIf (ModuliSupDittaDitt(strDitta) And EnumModuliExtraBit.PICKING) <> 0 Then
                    bUsaNuovoPicking = False
                ElseIf (ModuliExtDittaDitt(strDitta) And EnumModuliSupBit.PKGROUPAGE) <> 0 Then
                    bUsaNuovoPicking = True
                Else
                    If oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "UsaNuovoPicking", "N", "", "N") = "N" Then bUsaNuovoPicking = True
                End If
                If bUsaNuovoPicking = True Then
                    ' On the file route, an empty ASC server directory ends the call with True
                    ' before any id is reserved or any file is touched.
                    If GetAscServDir() = "" Then
                        Return True
                    End If
                End If
                ' A zero id means a fresh picking: a new id is drawn and checked against existing
                ' pickings, so no earlier picking is reused by mistake.
                If lIdpick = 0 Then
                    ' Diverse filiali accordpate sul medesimo idpick
                    ' Se lIdpick = 0 è perchè non essendo in accordpamento vado ad accorpare in base a quanto è passato
                    lIdpick = oCldComm.LegNuma(strDitta, "PK", " ", 0, True)
                    ' An error text from the numbering calls is only reported through
                    ' ThrowRemoteEvent; execution continues with the id that came back.
                    lIdpick = oCldComm.AggNuma(strDitta, "PK", " ", 0, lIdpick, True, False, strErr, Nothing)
                    If strErr <> "" Then
                        ThrowRemoteEvent(New NTSEventArgs("", strErr))
                    End If
                    If bUsaNuovoPicking = True Then
                        ' The file name pads the id to nine digits, so id 42 gives
                        ' PIK000000042.PIK in the picking directory. While a file with that name
                        ' exists, another number is drawn.
                        strPathPick = GetPikDir() & "PIK" & lIdpick.ToString("000000000") & ".PIK"
                        Do While File.Exists(strPathPick)
                            lIdpick = oCldComm.LegNuma(strDitta, "PK", " ", 0, True)
                            lIdpick = oCldComm.AggNuma(strDitta, "PK", " ", 0, lIdpick, True, False, strErr, Nothing)
                            If strErr <> "" Then
                                ThrowRemoteEvent(New NTSEventArgs("", strErr))
                            End If
                            strPathPick = GetPikDir() & "PIK" & lIdpick.ToString("000000000") & ".PIK"
                        Loop
                    Else
                        ' Database route: CreaPickingControllaEsiste fills tbTmp with any picking
                        ' already stored under the id, and the loop draws new numbers until none
                        ' is found.
                        If oCldComm.CreaPickingControllaEsiste(strDitta, lIdpick, tbTmp) = False Then
                            Return False
                        End If
                        Do While tbTmp.Rows.Count <> 0
                            lIdpick = oCldComm.LegNuma(strDitta, "PK", " ", 0, True)
                            lIdpick = oCldComm.AggNuma(strDitta, "PK", " ", 0, lIdpick, True, False, strErr, Nothing)
                            If oCldComm.CreaPickingControllaEsiste(strDitta, lIdpick, tbTmp) = False Then
                                Return False
                            End If
                        Loop
                        ' A freshly numbered picking is not a groupage, so its header later gets
                        ' type P.
                        bCreaPickGroupage = False
                        ' tbTmp is emptied because it is reused for the address lookups below.
                        tbTmp.Clear()
                    End If
                Else
                    ' A non-zero id comes from the caller. On the file route the old file is
                    ' deleted unless appending, so the writer starts from an empty file;
                    ' File.Delete does nothing when the file is absent.
                    If bUsaNuovoPicking = True Then
                        strPathPick = GetPikDir() & "PIK" & lIdpick.ToString("000000000") & ".PIK"
                        If bAggiungiFile = False Then
                            File.Delete(strPathPick)
                        End If
                    Else
                        ' On the database route, appending to an existing id marks the header as
                        ' groupage (G). Replacing deletes the old picking first and falls back to
                        ' a plain picking (P).
                        bCreaPickGroupage = True
                        If bAggiungiFile = False Then
                            If oCldComm.CreaPickingCancellaVecchio(strDitta, lIdpick) = False Then
                                Return False
                            End If
                            bCreaPickGroupage = False
                        End If
                    End If
                End If

                ' nRigaFile numbers the detail records written to the file in this call, starting
                ' from 1.
                nRigaFile = 1
                If bUsaNuovoPicking = True Then
                    ' The second argument makes the writer append when bAggiungiFile is True and
                    ' overwrite otherwise; Finally closes it on every exit.
                    swPick = New StreamWriter(strPathPick, bAggiungiFile)
                Else
                    ' Database route: empty TESTPIC and MOVPIC tables get the database column
                    ' structure and defaults, so rows added later keep default values in the
                    ' columns not set here.
                    oCldComm.GetTableStructure("TESTPIC", False, tbTestPic, Nothing)
                    oCldComm.GetTableStructure("MOVPIC", False, tbMovPic, Nothing)
                    oCldComm.SetTableDefaultValueFromDB("TESTPIC", tbTestPic.DataSet)
                    oCldComm.SetTableDefaultValueFromDB("MOVPIC", tbMovPic.DataSet)
                End If
                strRagsoc1 = ""
                strRagsoc2 = ""
                strInd = ""
                strCap = ""
                strCitta = ""
                strPro = ""
                ' The document head is required: a failed read or an empty result returns False.
                If oCldComm.CreaPickingLeggiNota(strDitta, strTipork, nAnno, strSerie, lNumdoc, tbNota) = False Then
                    Return False
                End If
                If tbNota.Rows.Count = 0 Then
                    Return False
                End If
                Dim myRow As DataRow
                ' Only the first head row is used. Its warehouse code must validate against
                ' TABMAGA, or the method returns False.
                myRow = tbNota.Rows(0)
                '*******Inizio codice mod. 0000376 del 30/03/2010 
                If oCldComm.ValCodiceDb(NTSCStr(myRow.Item("tm_magaz")), strDitta, "TABMAGA", "S", "", tbDitt, "", "", "") = False Then
                    Return False
                End If
                '*******Fine Codice mod. 0000376 del 30/03/2010 
                'Estraggo l'intestazione del magazzino di destinazione
                If NTSCInt(myRow.Item("tm_coddest")) <> 0 Then
                    ' With a destination code, the address comes from the DESTDIV entry of that
                    ' code for the account tm_conto. If that entry is not found, the account's own
                    ' ANAGRA record is used instead.
                    oCldComm.ValCodiceDb(NTSCInt(myRow.Item("tm_coddest")).ToString, strDitta, "DESTDIV", "N", "", tbTmp, myRow.Item("tm_conto").ToString, "", "")
                    If tbTmp.Rows.Count = 0 Then
                        tbTmp.Clear()
                        oCldComm.ValCodiceDb(NTSCInt(myRow.Item("tm_conto")).ToString, strDitta, "ANAGRA", "N", "", tbTmp, "", "", "")
                        strRagsoc1 = NTSCStr(tbTmp.Rows(0).Item("an_descr1"))
                        strRagsoc2 = NTSCStr(tbTmp.Rows(0).Item("an_descr2"))
                        strInd = NTSCStr(tbTmp.Rows(0).Item("an_indir"))
                        strCap = NTSCStr(tbTmp.Rows(0).Item("an_cap"))
                        strCitta = NTSCStr(tbTmp.Rows(0).Item("an_citta"))
                        strPro = NTSCStr(tbTmp.Rows(0).Item("an_prov"))
                    Else
                        strRagsoc1 = NTSCStr(tbTmp.Rows(0).Item("dd_nomdest"))
                        strRagsoc2 = NTSCStr(tbTmp.Rows(0).Item("dd_nomdest2"))
                        strInd = NTSCStr(tbTmp.Rows(0).Item("dd_inddest"))
                        strCap = NTSCStr(tbTmp.Rows(0).Item("dd_capdest"))
                        strCitta = NTSCStr(tbTmp.Rows(0).Item("dd_locdest"))
                        strPro = NTSCStr(tbTmp.Rows(0).Item("dd_prodest"))
                    End If
                    tbTmp.Clear()
                Else
                    ' Without a destination code, the address is the account's own ANAGRA record.
                    oCldComm.ValCodiceDb(NTSCInt(myRow.Item("tm_conto")).ToString, strDitta, "ANAGRA", "N", "", tbTmp, "", "", "")
                    strRagsoc1 = NTSCStr(tbTmp.Rows(0).Item("an_descr1"))
                    strRagsoc2 = NTSCStr(tbTmp.Rows(0).Item("an_descr2"))
                    strInd = NTSCStr(tbTmp.Rows(0).Item("an_indir"))
                    strCap = NTSCStr(tbTmp.Rows(0).Item("an_cap"))
                    strCitta = NTSCStr(tbTmp.Rows(0).Item("an_citta"))
                    strPro = NTSCStr(tbTmp.Rows(0).Item("an_prov"))
                End If
                tbTmp.Clear()

                If bUsaNuovoPicking = True Then
                    ' Header record tagged 1 with pipe-separated fields. It holds firm, id,
                    ' account, destination, the six address parts, the document key, the date as
                    ' six ddMMyy digits and further head fields. Then come the note (line breaks
                    ' turned into spaces, cut to 255 characters), the fixed values N and -1, the
                    ' user name and the carrier description.
                    strComando = "1|" & strDitta & "|" & lIdpick & "|" & myRow.Item("tm_conto") & "|" & myRow.Item("tm_coddest") & "|" & strRagsoc1 & "|" & strRagsoc2 & "|" & strInd & "|" & strCap & "|" & strCitta & "|" & strPro & "|" & strTipork & "|" & nAnno & "|" & strSerie & "|" & lNumdoc & "|" & NTSCDate(myRow.Item("tm_datdoc")).ToString("ddMMyy") & "|" & myRow.Item("tm_conto2") & "|" & NTSCStr(myRow.Item("tm_riferim")) & "|" & myRow.Item("tm_vettor") & "|" & NTSCStr(myRow.Item("tm_aspetto")) & "|" & myRow.Item("tm_totcoll") & "|" & myRow.Item("tm_peso") & "|" & myRow.Item("tm_pesonetto") & "|" & Left(Replace(NTSCStr(myRow.Item("tm_note")), vbCrLf, " "), 255) & "|N|-1|" & oApp.User.Nome & "|" & NTSCStr(myRow.Item("tb_desvett"))
                    swPick.WriteLine(strComando)
                Else
                    ' Database route: a single header row with rigapick 0. A groupage header also
                    ' calls CraePickingGroupage for the id before the other fields are filled.
                    tbTestPic.Rows.Add()
                    tbTestPic.Rows(0).Item("codditt") = strDitta
                    tbTestPic.Rows(0).Item("tp_idpick") = lIdpick
                    tbTestPic.Rows(0).Item("tp_rigapick") = 0
                    If bCreaPickGroupage = True Then
                        tbTestPic.Rows(0).Item("tp_tiporkp") = "G"
                        oCldComm.CraePickingGroupage(strDitta, lIdpick)
                    Else
                        tbTestPic.Rows(0).Item("tp_tiporkp") = "P"
                    End If
                    tbTestPic.Rows(0).Item("tp_conto") = myRow.Item("tm_conto")
                    tbTestPic.Rows(0).Item("tp_mxanno") = nAnno
                    tbTestPic.Rows(0).Item("tp_mxserie") = strSerie
                    tbTestPic.Rows(0).Item("tp_mxnumdoc") = lNumdoc
                    tbTestPic.Rows(0).Item("tp_mxtipork") = strTipork
                    tbTestPic.Rows(0).Item("tp_datdoc") = myRow.Item("tm_datdoc")
                    tbTestPic.Rows(0).Item("tp_riferim") = myRow.Item("tm_riferim")
                    tbTestPic.Rows(0).Item("tp_totcoll") = myRow.Item("tm_totcoll")
                    tbTestPic.Rows(0).Item("tp_aspetto") = myRow.Item("tm_aspetto")
                    tbTestPic.Rows(0).Item("tp_note") = myRow.Item("tm_note")
                    tbTestPic.Rows(0).Item("tp_peso") = myRow.Item("tm_peso")
                    tbTestPic.Rows(0).Item("tp_pesonetto") = myRow.Item("tm_pesonetto")
                    tbTestPic.Rows(0).Item("tp_ultagg") = Now
                    tbTestPic.Rows(0).Item("tp_opnome") = oApp.User.Nome
                    tbTestPic.Rows(0).Item("tp_totvolume") = 0
                    tbTestPic.Rows(0).Item("tp_vistato") = "N"
                    tbTestPic.Rows(0).Item("tp_flchiusa") = "N"
                    tbTestPic.Rows(0).Item("tp_annpar") = 0
                    tbTestPic.Rows(0).Item("tp_numpar") = 0
                    tbTestPic.Rows(0).Item("tp_alfpar") = " "
                End If
                ' myRow is released here; it is reused below as the row variable of the detail
                ' loops.
                myRow = Nothing

                tbNota.Clear()
                ' The document rows are read into tbRighe; a failed read returns False.
                If oCldComm.CreaPickingLeggiRigheNota(strDitta, strTipork, nAnno, strSerie, lNumdoc, tbRighe) = False Then
                    Return False
                End If

                ' Database route only: a row whose article has a size grid is split into one row
                ' per size with a positive quantity. The loop bound is fixed at the start, so the
                ' rows appended here are not expanded again.
                If bUsaNuovoPicking = False Then
                    For nRiga As Integer = tbRighe.Rows.Count - 1 To 0 Step -1
                        myRow = tbRighe.Rows(nRiga)
                        If NTSCInt(myRow("ar_codtagl")) > 0 Then
                            oCldComm.ValCodiceDb(NTSCStr(myRow("ar_codtagl")), strDitta, "TABTAGL", "N", "", tbTmp, "", "", "")
                            bPrimo = True
                            ' The 24 size columns mm_quant01 to mm_quant24 are paired with the
                            ' labels tb_dest01 to tb_dest24 of the TABTAGL entry. For example, 2
                            ' in size 03 and 1 in size 05 turn the row itself into quantity 2 with
                            ' label tb_dest03, plus a copy with quantity 1 and label tb_dest05.
                            For nTaglia = 1 To 24
                                If NTSCDec(tbRighe.Rows(nRiga)("mm_quant" & nTaglia.ToString("00"))) > 0 Then
                                    If bPrimo = True Then
                                        myRow("mm_quant") = tbRighe.Rows(nRiga)("mm_quant" & nTaglia.ToString("00"))
                                        myRow("mm_tctaglia") = tbTmp.Rows(0)("tb_dest" & nTaglia.ToString("00"))
                                        myRow("mm_tcindtagl") = myRow("ar_codtagl")
                                        bPrimo = False
                                    Else
                                        ' Each later size clones the current row values, then
                                        ' overwrites quantity, size label and grid code.
                                        tbRighe.Rows.Add()
                                        tbRighe.Rows(tbRighe.Rows.Count - 1).ItemArray = myRow.ItemArray
                                        tbRighe.Rows(tbRighe.Rows.Count - 1)("mm_quant") = tbRighe.Rows(nRiga)("mm_quant" & nTaglia.ToString("00"))
                                        tbRighe.Rows(tbRighe.Rows.Count - 1)("mm_tctaglia") = tbTmp.Rows(0)("tb_dest" & nTaglia.ToString("00"))
                                        tbRighe.Rows(tbRighe.Rows.Count - 1)("mm_tcindtagl") = myRow("ar_codtagl")
                                    End If
                                End If
                            Next
                        End If
                        myRow = Nothing
                    Next
                End If

                ' Each row, size copies included, becomes one picking line or one line per serial
                ' number.
                For Each myRow In tbRighe.Rows
                    strBarcode = ""
                    ' Barcode search order for an article: by the row unit mm_unmis, then by
                    ' mm_ump, then with no unit. The first match wins, and the barcode stays empty
                    ' if none is found or the article code is blank.
                    If Trim(NTSCStr(myRow.Item("mm_codart"))) <> "" Then
                        If oCldComm.CreaPickingGetFirstBarcode(strDitta, myRow.Item("mm_codart").ToString, myRow.Item("mm_unmis").ToString, tbTmp) = False Then
                            Return False
                        End If
                        If tbTmp.Rows.Count > 0 Then
                            strBarcode = NTSCStr(tbTmp.Rows(0).Item("bc_code"))
                        Else
                            tbTmp.Clear()
                            If oCldComm.CreaPickingGetFirstBarcode(strDitta, myRow.Item("mm_codart").ToString, myRow.Item("mm_ump").ToString, tbTmp) = False Then
                                Return False
                            End If
                            If tbTmp.Rows.Count > 0 Then
                                strBarcode = NTSCStr(tbTmp.Rows(0).Item("bc_code"))
                            Else
                                tbTmp.Clear()
                                If oCldComm.CreaPickingGetFirstBarcode(strDitta, myRow.Item("mm_codart").ToString, "", tbTmp) = False Then
                                    Return False
                                End If
                                If tbTmp.Rows.Count > 0 Then
                                    strBarcode = NTSCStr(tbTmp.Rows(0).Item("bc_code"))
                                End If
                            End If
                        End If
                        tbTmp.Clear()
                    End If

                    ' The serial numbers of the row decide the output: none gives one line for the
                    ' row, otherwise there is one line per serial with that serial's quantity.
                    If oCldComm.CreaPickingGetMatricole(strDitta, myRow.Item("mm_tipork").ToString, NTSCInt(myRow.Item("mm_anno")), myRow.Item("mm_serie").ToString, NTSCInt(myRow.Item("mm_numdoc")), NTSCInt(myRow.Item("mm_riga")), tbTmp) = False Then
                        Return False
                    End If
                    If tbTmp.Rows.Count = 0 Then
                        tbTmp.Clear()
                        ' The LMS flag is S when the row carries a lot or a serial code, and N
                        ' otherwise.
                        strLMS = "N"
                        If NTSCInt(myRow.Item("mm_lotto")) <> 0 Or NTSCStr(myRow.Item("mm_matric")) <> "" Then
                            strLMS = "S"
                        End If
                        If bUsaNuovoPicking = True Then
                            ' Detail record tagged 2 with sub-row 0. When mm_colli is non-zero,
                            ' the first quantity is mm_colli in unit mm_unmis; otherwise it is
                            ' mm_quant in unit mm_ump. The second quantity is mm_quant. The
                            ' location is mm_ubicaz when ar_gesubic is S, else the article's
                            ' ar_ubicaz.
                            strComando = "2|" & strDitta & "|" & strTipork & "|" & nAnno & "|" & strSerie & "|" & lNumdoc & "|" & myRow.Item("mm_riga") & "|0|" & NTSCStr(myRow.Item("mm_codart")) & "|" & IIf(NTSCDec(myRow.Item("mm_colli")) <> 0, NTSCStr(myRow.Item("mm_unmis")), NTSCStr(myRow.Item("mm_ump"))).ToString & "|" & NTSCStr(myRow.Item("mm_descr")) & "|" & IIf(NTSCDec(myRow.Item("mm_colli")) <> 0, CStr(myRow.Item("mm_colli")), CStr(myRow.Item("mm_quant"))).ToString & "|" & myRow.Item("mm_quant") & "|" & strBarcode & "|" & NTSCStr(myRow.Item("mm_stasino")) & "|0|0|" & myRow.Item("mm_lotto") & "|" & NTSCStr(myRow.Item("mm_desint")) & "|" & NTSCStr(myRow.Item("mm_ump")) & "|" & Replace(NTSCStr(myRow.Item("mm_note")), vbCrLf, " ") & "|" & myRow.Item("mm_fase") & "|" & NTSCStr(IIf(myRow.Item("ar_gesubic").ToString = "S", myRow.Item("mm_ubicaz"), myRow.Item("ar_ubicaz"))) & "|" & NTSCStr(myRow("ar_gestmatr")) & "|" & NTSCStr(myRow("ar_geslotti")) & "|" & nRigaFile & "||" & NTSCStr(myRow("ar_unmis2")) & "|" & myRow("ar_conver") & "|" & NTSCStr(myRow("ar_confez2")) & "|" & myRow("ar_qtacon2") & "||" & strLMS & "|" & myRow("ar_gesubic") & "|" & myRow("mm_commeca")
                            swPick.WriteLine(strComando)
                            nRigaFile = nRigaFile + 1
                        Else
                            ' Database route: one MOVPIC row per document row, numbered by
                            ' nRigaPick from 1 and linked back to the document through the mx
                            ' fields and mp_mxriga.
                            tbMovPic.Rows.Add()
                            With tbMovPic.Rows(tbMovPic.Rows.Count - 1)
                                .Item("codditt") = strDitta
                                .Item("mp_idpick") = lIdpick
                                .Item("mp_rigapick") = 0
                                .Item("mp_riga") = nRigaPick
                                .Item("mp_codart") = myRow.Item("mm_codart")
                                .Item("mp_unmis") = myRow.Item("mm_unmis")
                                ' Packs fall back to the quantity when mm_colli is zero; for
                                ' example, colli 0 and quant 12 give mp_colli 12.
                                .Item("mp_colli") = (IIf(NTSCDec(myRow.Item("mm_colli")) <> 0, myRow.Item("mm_colli"), myRow.Item("mm_quant")))
                                .Item("mp_quant") = myRow.Item("mm_quant")
                                .Item("mp_lotto") = myRow.Item("mm_lotto")
                                ' The alphanumeric lot code comes from ANALOTTI for the lot and
                                ' article; without a match a blank is stored.
                                ocldBase.ValCodiceDb(NTSCStr(myRow.Item("mm_lotto")), strDitta, "ANALOTTI", "N", "", tbAna, NTSCStr(myRow.Item("mm_codart")), "", "")
                                If tbAna.Rows.Count > 0 Then
                                    .Item("mp_codalflot") = tbAna.Rows(0).Item("alo_lottox")
                                Else
                                    .Item("mp_codalflot") = " "
                                End If
                                .Item("mp_commeca") = myRow.Item("mm_commeca")
                                .Item("mp_ump") = myRow.Item("mm_ump")
                                .Item("mp_note") = myRow.Item("mm_note")
                                .Item("mp_fase") = myRow.Item("mm_fase")
                                .Item("mp_ubicaz") = " "
                                .Item("mp_ultagg") = Now
                                .Item("mp_tctaglia") = myRow.Item("mm_tctaglia")
                                .Item("mp_tcindtagl") = myRow.Item("mm_tcindtagl")
                                .Item("mp_mxanno") = nAnno
                                .Item("mp_mxnumdoc") = lNumdoc
                                .Item("mp_mxserie") = strSerie
                                .Item("mp_mxtipork") = strTipork
                                .Item("mp_mxriga") = myRow.Item("mm_riga")
                                .Item("mp_subriga") = 0
                                .Item("mp_idpall") = 0
                                .Item("mp_rigapall") = 0
                                .Item("mp_numpack") = " "
                                .Item("mp_barcode") = " "
                                .Item("mp_barcoder") = " "
                                .Item("mp_flevas") = "C"
                                .Item("mp_rigapack") = 0
                                .Item("mp_flcompl") = "N"
                                .Item("mp_colliriscr") = 0
                                .Item("mp_quantriscr") = 0
                            End With
                            nRigaPick = nRigaPick + 1
                        End If
                    Else
                        ' With serials the LMS flag is S, and nSub numbers this row's serials from
                        ' 0 in the file records.
                        strLMS = "S"
                        nSub = 0
                        For Each myRow2 As DataRow In tbTmp.Rows
                            If bUsaNuovoPicking = True Then
                                ' Same layout as the single-line record, but the sub-row is nSub
                                ' and both quantities are the serial's mma_quant. The unit is
                                ' mm_ump, and the serial code fills the field that is empty in the
                                ' single-line record.
                                strComando = "2|" & strDitta & "|" & strTipork & "|" & nAnno & "|" & strSerie & "|" & lNumdoc & "|" & myRow.Item("mm_riga") & "|" & nSub & "|" & NTSCStr(myRow.Item("mm_codart")) & "|" & NTSCStr(myRow.Item("mm_ump")) & "|" & NTSCStr(myRow.Item("mm_descr")) & "|" & myRow2.Item("mma_quant") & "|" & myRow2.Item("mma_quant") & "|" & strBarcode & "|" & NTSCStr(myRow.Item("mm_stasino")) & "|0|0|" & myRow.Item("mm_lotto") & "|" & NTSCStr(myRow.Item("mm_desint")) & "|" & NTSCStr(myRow.Item("mm_ump")) & "|" & Replace(NTSCStr(myRow.Item("mm_note")), vbCrLf, " ") & "|" & myRow.Item("mm_fase") & "|" & NTSCStr(IIf(myRow.Item("ar_gesubic").ToString = "S", myRow.Item("mm_ubicaz"), myRow.Item("ar_ubicaz"))) & "|" & NTSCStr(myRow("ar_gestmatr")) & "|" & NTSCStr(myRow("ar_geslotti")) & "|" & nRigaFile & "||" & NTSCStr(myRow("ar_unmis2")) & "|" & myRow("ar_conver") & "|" & NTSCStr(myRow("ar_confez2")) & "|" & myRow("ar_qtacon2") & "|" & NTSCStr(myRow2("mma_matric")) & "|" & strLMS & "|" & myRow("ar_gesubic") & "|" & myRow("mm_commeca")
                                swPick.WriteLine(strComando)
                                nRigaFile = nRigaFile + 1
                            Else
                                ' Each serial gets its own MOVPIC row with a new mp_riga, while
                                ' mp_subriga stays 0. Packs and quantity both equal the serial's
                                ' quantity.
                                tbMovPic.Rows.Add()
                                With tbMovPic.Rows(tbMovPic.Rows.Count - 1)
                                    .Item("codditt") = strDitta
                                    .Item("mp_idpick") = lIdpick
                                    .Item("mp_rigapick") = 0
                                    .Item("mp_riga") = nRigaPick
                                    .Item("mp_codart") = myRow.Item("mm_codart")
                                    .Item("mp_unmis") = myRow.Item("mm_unmis")
                                    .Item("mp_colli") = myRow2.Item("mma_quant")
                                    .Item("mp_quant") = myRow2.Item("mma_quant")
                                    .Item("mp_matric") = myRow2.Item("mma_matric")
                                    .Item("mp_lotto") = myRow.Item("mm_lotto")
                                    ' Unlike the single-line case, nothing is written when the lot
                                    ' is not found, so mp_codalflot keeps its table default.
                                    ocldBase.ValCodiceDb(NTSCStr(myRow.Item("mm_lotto")), strDitta, "ANALOTTI", "N", "", tbAna, NTSCStr(myRow.Item("mm_codart")), "", "")
                                    If tbAna.Rows.Count > 0 Then
                                        .Item("mp_codalflot") = tbAna.Rows(0).Item("alo_lottox")
                                    End If
                                    .Item("mp_commeca") = myRow.Item("mm_commeca")
                                    .Item("mp_ump") = myRow.Item("mm_ump")
                                    .Item("mp_note") = myRow.Item("mm_note")
                                    .Item("mp_fase") = myRow.Item("mm_fase")
                                    .Item("mp_ubicaz") = " "
                                    .Item("mp_ultagg") = Now
                                    .Item("mp_tctaglia") = myRow.Item("mm_tctaglia")
                                    .Item("mp_tcindtagl") = myRow.Item("mm_tcindtagl")
                                    .Item("mp_mxanno") = nAnno
                                    .Item("mp_mxnumdoc") = lNumdoc
                                    .Item("mp_mxserie") = strSerie
                                    .Item("mp_mxtipork") = strTipork
                                    .Item("mp_mxriga") = myRow.Item("mm_riga")
                                    .Item("mp_subriga") = 0
                                    .Item("mp_idpall") = 0
                                    .Item("mp_rigapall") = 0
                                    .Item("mp_numpack") = " "
                                    .Item("mp_barcode") = " "
                                    .Item("mp_barcoder") = " "
                                    .Item("mp_flevas") = "C"
                                    .Item("mp_rigapack") = 0
                                    .Item("mp_flcompl") = "N"
                                    .Item("mp_colliriscr") = 0
                                    .Item("mp_quantriscr") = 0
                                End With
                                nRigaPick = nRigaPick + 1
                            End If
                            nSub = nSub + 1
                        Next
                        ' tbTmp is emptied so the next row's barcode and serial lookups start from
                        ' no rows.
                        tbTmp.Clear()
                    End If
                Next
                tbRighe.Clear()

                ' On both routes the id is written back to the document head before the picking
                ' itself is saved.
                If oCldComm.CreaPickingAggIdpickNota(strDitta, strTipork, nAnno, strSerie, lNumdoc, lIdpick) = False Then
                    Return False
                End If
                If bUsaNuovoPicking = True Then
                    ' Closing flushes the file before CreaPickingGetAllBarcode runs for the same
                    ' id.
                    swPick.Close()
                    If bNonAggiungiBarcode = False Then
                        CreaPickingGetAllBarcode(strCaller, strDitta, lIdpick)
                    End If
                Else
                    ' CreaPickingSalvaDati stores the header and detail tables together with the
                    ' user name; a failure returns False.
                    If oCldComm.CreaPickingSalvaDati(strDitta, lIdpick, oApp.User.Nome, tbTestPic, tbMovPic) = False Then
                        Return False
                    End If
                End If
                Return True

            Else
                Return True
            End If

        Catch ex As Exception
            ' Errors are either rethrown as NTSException or sent as a remote event. In the second
            ' case the function reaches its end without a Return, so it yields False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' The working tables are emptied and the file closed on every exit path, including
            ' early returns and errors.
            If swPick IsNot Nothing Then swPick.Close()
            tbNota.Clear()
            tbRighe.Clear()
            tbTmp.Clear()
        End Try


    End Function

#End Region

End Class
