' Writes a fixed-width foreign bank-transfer file for one payment batch, unless a custom override
' handles the call or the user picks the SEPA layout, in which case GenAbiBonifSepa does the work.
' The company's own bank is taken from the first due item and checked, and its Italian IBAN is
' built from its parts. The file then gets one " PE" header, six records per due item (H1, P1, PH,
' P5, P8, P9) and one " EF" trailer with counts and totals. Blocking problems return False; other
' problems only add warnings to strErr. On success strNomeFile holds the written path, and the
' file may also be copied to a configured folder.
Option Strict Off
Option Explicit On

Imports System
Imports System.Collections
Imports System.Data
Imports System.Windows.Forms
Imports System.IO
Imports SytaVan.CLN__STD
Partial Public Class CLELBMENU
    Inherits CLE__BASN

    ''' <summary>
    ''' strNomeFile is output only: it is overwritten with the generated path. strErr is appended
    ''' to, never reset, so callers see earlier text plus new messages. strOperat, strDtvalbon,
    ''' strTipoScadenze and bRaggruppaBonificiForn are used here only when passed on to the custom
    ''' override or to the SEPA generator.
    ''' </summary>
    Public Overridable Function GenBonifEst(ByVal strDitta As String, ByVal strOperat As String, ByVal strDtdist As String, ByVal strDtvalbon As String, ByRef strNomeFile As String, ByVal strTipoScadenze As String, ByVal strTippaga As String, ByVal nDistAnno As Integer, ByVal lDistNum As Integer, ByVal strPnint As String, ByVal bPrefissaFileAbiConDitta As Boolean, ByVal strPathFileAbi As String, ByRef strErr As String, ByVal bRaggruppaBonificiForn As Boolean) As Boolean
        Dim dttAnaz As DataTable = New DataTable
        Dim tabban As DataTable = New DataTable
        Dim tabscad As DataTable = New DataTable
        Dim tabpag As DataTable = New DataTable
        Dim tabanag As DataTable = New DataTable
        Dim tabcab As DataTable = New DataTable
        Dim rScad() As DataRow = Nothing

        Dim i As Integer = 0
        Dim lRec As Integer
        Dim lCodValFor As Integer
        Dim lProgRec As Integer
        Dim dTotBon As Decimal
        Dim dTotVal As Decimal
        Dim strNomeFileAbi As String
        Dim strRecvalim As String
        Dim strRifDistinta As String
        Dim strCodval As String
        Dim strCodValFor As String
        Dim strIbanBenef As String
        Dim strRecord As String
        Dim strNumDisp As String
        Dim strCauVal As String
        Dim strCin As String
        Dim strAbi As String
        Dim strCab As String
        Dim strCodInt As String
        Dim strStatobanc As String
        Dim strIban As String
        Dim strSwift As String
        Dim strApp As String
        Dim strEstBon As String
        Dim sw As StreamWriter = Nothing
        Dim nCod770 As Integer
        Dim evnt As NTSEventArgs
        strRecord = ""
        strNumDisp = ""
        lRec = 0
        lProgRec = 0
        dTotBon = 0
        dTotVal = 0
        strNomeFileAbi = ""
        strRecvalim = ""
        strRifDistinta = ""
        strCodval = ""
        strCauVal = ""
        strCin = ""
        strAbi = ""
        strCab = ""
        strCodInt = ""
        strCodValFor = ""
        strApp = ""
        strSwift = ""
        strIbanBenef = ""
        nCod770 = 0
        strEstBon = ".asc"
        lCodValFor = 0
        evnt = Nothing
        Try
            Dim ArgArr As ArrayList
            Dim objResult As Object = Nothing
            ' The arguments are packed in declaration order, so the ByRef values strNomeFile and
            ' strErr sit at indexes 4 and 12 and can be read back after a custom implementation
            ' has run.
            ArgArr = New ArrayList(New Object() {strDitta, strOperat, strDtdist, strDtvalbon, strNomeFile, strTipoScadenze, strTippaga, nDistAnno, lDistNum, strPnint, bPrefissaFileAbiConDitta, strPathFileAbi, strErr, bRaggruppaBonificiForn})
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, ArgArr, objResult) Then
                strNomeFile = NTSCStr(ArgArr(4))
                strErr = NTSCStr(ArgArr(12))
                Return (objResult)
            End If

            ' The answer comes back through a remote event. Only "YES" routes to the SEPA
            ' generator and returns its result; any other reply continues with the older
            ' fixed-width layout below.
            evnt = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 130220847384328049, "Generazione BONIFICO ESTERO secondo il tracciato SEPA (SI) o con il vecchio tracciato (NO)?"))
            ThrowRemoteEvent(evnt)
            If evnt.RetValue = "YES" Then
                Return (GenAbiBonifSepa(strDitta, strOperat, strDtdist, strDtvalbon, strNomeFile, strTipoScadenze, strTippaga, nDistAnno, lDistNum, strPnint, bPrefissaFileAbiConDitta, bRaggruppaBonificiForn, Nothing, Nothing, Nothing, strPathFileAbi, True, strErr))
            End If

            ' The batch date is checked before any database access because it is written into both
            ' the header and the trailer.
            If Not IsDate(strDtdist) Then
                strErr &= vbCrLf & oApp.Tr(Me, 128939607057524224, "Data distinta obbligatoria per la generazione dei file BONIFICO ESTERO")
                Return (False)
            End If

            oCldComm.ValCodiceDb(strDitta, strDitta, "TABANAZ", "S", "", dttAnaz, "", "", "")

            ' tabscad receives the batch's due items; when the loader fails, False is returned
            ' without adding a message here.
            If Not oCldComm.GetDataScadenDistinta(strDitta, strTippaga, nDistAnno, lDistNum, strPnint, False, tabscad) Then
                Return (False)
            End If
            ' Select with no filter returns every row, so rScad holds all due items in table
            ' order.
            rScad = tabscad.Select()
            If rScad.Length = 0 Then
                strErr &= vbCrLf & oApp.Tr(Me, 130408994717584601, "Nessuna scadenza autorizzata")
                Return False
            End If

            If rScad.Length > 0 Then
                ' The bank code of the first due item chooses the company bank for the whole file;
                ' every later due item is assumed to use the same bank.
                oCldComm.ValCodiceDb(rScad(0).Item("sc_codbanc").ToString, strDitta, "TABBANC", "N", "", tabban, "", "", "")
            End If

            ' The extension comes from a company setting, with ".asc" as the default.
            strEstBon = oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "FileABICBIEstensioneFile", ".asc", " ", ".asc")
            'Nome file
            If bPrefissaFileAbiConDitta Then
                ' For example, company "01" and batch 12 give "01_Bone0012.asc". Batch numbers
                ' above 9999 produce more than four digits.
                strNomeFileAbi = strDitta & "_Bone" & Format(lDistNum, "0000") & strEstBon
            Else
                strNomeFileAbi = "Bone" & Format(lDistNum, "0000") & strEstBon
            End If
            ' Path and name are joined directly, so strPathFileAbi must already end with a
            ' separator.
            strNomeFile = strPathFileAbi & strNomeFileAbi

            ' The currency of the first due item applies to the whole file. A value of 0 means the
            ' local currency, which uses oApp.ValutaCorrente. Any other value is looked up in
            ' TABVALU, passing strCodValFor.
            lCodValFor = NTSCInt(rScad(0).Item("sc_codvalu"))
            If lCodValFor = 0 Then
                strCodValFor = oApp.ValutaCorrente
            Else
                oCldComm.ValCodiceDb(lCodValFor.ToString, strDitta, "TABVALU", "N", strCodValFor, Nothing, "", "", "")
            End If

            'Determinio il codice Swift
            strCodInt = oCldComm.GenAbiBIC(NTSCInt(tabban.Rows(0).Item("tb_abi")), NTSCInt(tabban.Rows(0).Item("tb_cab")))

            ' These checks run in order, and the first failure returns False before any file is
            ' created. The IBAN prefix must be exactly four characters and start with IT or SM.
            If NTSCStr(tabban.Rows(0).Item("tb_prefiban")) = "" Then
                strErr &= vbCrLf & oApp.Tr(Me, 128939607567696799, "Non è indicato il 'prefisso IBAN' nel cod. ns. banca |" & tabban.Rows(0).Item("tb_codbanc").ToString & "|")
                Return (False)
            End If
            If Len(NTSCStr(tabban.Rows(0).Item("tb_prefiban"))) <> 4 Then
                strErr &= vbCrLf & oApp.Tr(Me, 128939607892082179, "Il 'prefisso IBAN' nel cod. ns. banca |" & tabban.Rows(0).Item("tb_codbanc").ToString & "| deve essere di 4 caratteri")
                Return (False)
            End If
            If Left(NTSCStr(tabban.Rows(0).Item("tb_prefiban")), 2) <> "IT" And Left(NTSCStr(tabban.Rows(0).Item("tb_prefiban")), 2) <> "SM" Then
                strErr &= vbCrLf & oApp.Tr(Me, 128939608048962199, "Il 'prefisso IBAN' nel cod. ns. banca |" & tabban.Rows(0).Item("tb_codbanc").ToString & "| deve iniziare con i caratteri IT o SM.")
                Return (False)
            End If

            If NTSCStr(tabban.Rows(0).Item("tb_cin")) = "" Then
                strErr &= vbCrLf & oApp.Tr(Me, 128939608387879294, "Non è indicato il 'CIN' nel cod. ns. banca |" & tabban.Rows(0).Item("tb_codbanc").ToString & "|")
                Return (False)
            End If

            If NTSCInt(tabban.Rows(0).Item("tb_abi")) = 0 Then
                strErr &= vbCrLf & oApp.Tr(Me, 128939608664606899, "Non è indicato il cod. 'ABI banca' nel cod. ns. banca |" & tabban.Rows(0).Item("tb_codbanc").ToString & "|")
                Return (False)
            End If

            If NTSCInt(tabban.Rows(0).Item("tb_cab")) = 0 Then
                strErr &= vbCrLf & oApp.Tr(Me, 128939609044931569, "Non è indicato il cod. 'CAB filiale' nel cod. ns. banca |" & tabban.Rows(0).Item("tb_codbanc").ToString & "|")
                Return (False)
            End If

            If Trim(NTSCStr(tabban.Rows(0).Item("tb_csbf"))) = "" Then
                strErr &= vbCrLf & oApp.Tr(Me, 128939609204780434, "Non è indicato il 'N° C/C' nel cod. ns. banca |" & tabban.Rows(0).Item("tb_codbanc").ToString & "|")
                Return (False)
            End If

            'Codice IBAN (Italia)
            strIban = "" & NTSCStr(tabban.Rows(0).Item("tb_prefiban")) & NTSCStr(tabban.Rows(0).Item("tb_cin")) & Right("00000" & NTSCInt(tabban.Rows(0).Item("tb_abi")), 5) & Right("00000" & NTSCInt(tabban.Rows(0).Item("tb_cab")), 5) & Right("000000000000" & Trim(NTSCStr(tabban.Rows(0).Item("tb_csbf"))), 12)
            ' The IBAN is built as prefix(4) + CIN + ABI(5) + CAB(5) + account(12). Right()
            ' zero-pads and also truncates to the field width. For example, prefix "IT60", CIN
            ' "X", ABI 3002, CAB 1600 and account "123456" give "IT60" "X" "03002" "01600"
            ' "000000123456" = 27 characters.
            If strIban = "" Then
                strErr &= vbCrLf & oApp.Tr(Me, 128238883469621872, "Attenzione: codice IBAN (italia) non indicato per la banca di codice |" & tabban.Rows(0).Item("tb_codbanc").ToString & "|.")
                Return (False)
            End If
            ' With a one-character CIN the length is always 27, so this mainly rejects a CIN of
            ' any other length.
            If strIban.Length <> 27 Then
                strErr &= vbCrLf & oApp.Tr(Me, 128383223203536000, "Attenzione: codice IBAN (italia) '|" & strIban & "|' per la banca di codice |" & tabban.Rows(0).Item("tb_codbanc").ToString & "| non è di 27 caratteri.")
                Return (False)
            End If
            ' A missing company SWIFT/BIC only adds a warning; the PH field is then written as
            ' blanks.
            If strCodInt = "" Then
                strErr &= vbCrLf & oApp.Tr(Me, 128383223191836000, "Attenzione: codice internazionale SWIFT (tabella CAB) o BIC (tabella ABI) non indicato per la banca con ABI |" & tabban.Rows(0).Item("tb_abi").ToString & "| e CAB |" & tabban.Rows(0).Item("tb_cab").ToString & "|; integrarlo in 'Gestione ABI/CAB'. Proceduto ugualmente")
            End If

            ' Any earlier file with the same name is deleted, so each run rewrites the whole
            ' batch.
            If File.Exists(strNomeFile) Then File.Delete(strNomeFile)
            sw = New StreamWriter(strNomeFile, False)

            ' The batch reference is the year followed by the number, padded with spaces or cut to
            ' 20 characters.
            strRifDistinta = Left(nDistAnno.ToString & lDistNum.ToString & Space(20), 20)

            ' Header layout: " PE", bank reference (5), ABI (5), batch date as ddMMyy, batch
            ' reference (20), then filler.
            sw.WriteLine(" PE" & _
            Left(NTSCStr(tabban.Rows(0).Item("tb_rifriba")) & "     ", 5) & _
            Right("00000" & NTSCStr(tabban.Rows(0).Item("tb_abi")), 5) & _
            NTSCDate(strDtdist).ToString("ddMMyy") & _
            Left(strRifDistinta & Space(20), 20) & _
            Space(6) & Space(70) & "".PadLeft(5))
            ' lProgRec counts every record written, starting with the header. lRec is the 1-based
            ' sequence number of the current due item and is shared by its six records.
            lProgRec = 1
            lRec = 1
            dTotBon = 0
            For i = 0 To rScad.Length - 1
                ' When ABI or CAB is missing, the bank is treated as domestic ("DO") with no
                ' SWIFT, and only a warning is added.
                If NTSCInt(rScad(i).Item("sc_abi")) = 0 Or NTSCInt(rScad(i).Item("sc_cab")) = 0 Then
                    strErr &= vbCrLf & oApp.Tr(Me, 128238887427877740, "Attenzione: impossibile determinare lo stato e il codice SWIFT/BIC della banca per la scadenza: |" & rScad(i).Item("sc_conto").ToString & "| - |" & rScad(i).Item("sc_annpar").ToString & "| - |" & rScad(i).Item("sc_alfpar").ToString & "| - |" & rScad(i).Item("sc_numpar").ToString & "| - |" & rScad(i).Item("sc_numrata").ToString & "| a causa della mancanza della codifica di ABI o CAB. Verrà considerata una filiale nel territorio italiano.")
                    strStatobanc = "DO"
                    strSwift = ""
                Else
                    ' The CAB table is read by CAB, with the ABI passed as the extra key.
                    oCldComm.ValCodiceDb(rScad(i).Item("sc_cab").ToString, strDitta, "CAB", "N", "", tabcab, rScad(i).Item("sc_abi").ToString, "", "")
                    If tabcab.Rows.Count = 0 Then
                        strErr &= vbCrLf & oApp.Tr(Me, 128238889871814480, "Attenzione: impossibile determinare lo stato della banca per la scadenza: |" & rScad(i).Item("sc_conto").ToString & "| - |" & rScad(i).Item("sc_annpar").ToString & "| - |" & rScad(i).Item("sc_alfpar").ToString & "| - |" & rScad(i).Item("sc_numpar").ToString & "| - |" & rScad(i).Item("sc_numrata").ToString & "| a causa della mancanza della codifica di ABI o CAB. Verrà considerata una filiale nel territorio italiano.")
                        strStatobanc = "DO"
                        strSwift = ""
                    Else
                        strSwift = NTSCStr(tabcab.Rows(0).Item("AbcSwift"))
                        ' A state of "I" or blank counts as domestic; any other value marks the
                        ' bank as foreign ("IN").
                        If Trim(NTSCStr(tabcab.Rows(0).Item("abcstato"))) = "I" Or Trim(NTSCStr(tabcab.Rows(0).Item("abcstato"))) = "" Then
                            strStatobanc = "DO"
                        Else
                            strStatobanc = "IN"
                        End If
                        ' tabcab is reused for several lookups, so it is cleared after each one to
                        ' keep stale rows out of the next due item.
                        tabcab.Clear()
                        ' When the CAB row has no SWIFT code, the ABI table's alphanumeric code is
                        ' used instead.
                        If Trim(strSwift) = "" Then
                            '- Forzo il codice internazionale al codice ABI
                            oCldComm.ValCodiceDb(rScad(i).Item("sc_abi").ToString, strDitta, "ABI", "N", "", tabcab, "", "", "")
                            If tabcab.Rows.Count > 0 Then strSwift = NTSCStr(tabcab.Rows(0).Item("AbiCodalf"))
                            tabcab.Clear()
                        End If
                        If strSwift = "" Then
                            strErr &= vbCrLf & oApp.Tr(Me, 128238892588497372, "Attenzione: codice internazionale SWIFT (tabella CAB) o BIC (tabella ABI) non rilevato per la banca per la scadenza: |" & rScad(i).Item("sc_conto").ToString & "| - |" & rScad(i).Item("sc_annpar").ToString & "| - |" & rScad(i).Item("sc_alfpar").ToString & "| - |" & rScad(i).Item("sc_numpar").ToString & "| - |" & rScad(i).Item("sc_numrata").ToString & "|.Si procedere comunque.")
                        End If
                    End If
                End If

                ' A missing beneficiary IBAN only warns; the PH field is then written as 34
                ' blanks.
                strIbanBenef = NTSCStr(rScad(i).Item("sc_iban"))
                If Trim(strIbanBenef) = "" Then
                    strErr &= vbCrLf & oApp.Tr(Me, 128238892570064356, "Attenzione: codice IBAN beneficiario (ossia il campo 'IBAN estero') non indicato per la scadenza: |" & rScad(i).Item("sc_conto").ToString & "| - |" & rScad(i).Item("sc_annpar").ToString & "| - |" & rScad(i).Item("sc_alfpar").ToString & "| - |" & rScad(i).Item("sc_numpar").ToString & "| - |" & rScad(i).Item("sc_numrata").ToString & "|.Si procedere comunque.")
                End If

                ' H1 identifies the due item. It holds the 7-digit sequence number, a fixed
                ' literal, the account (9 digits), the year, the series, the item number (6
                ' digits), the installment (2 digits) and padding.
                strRecord = " H1" & Format(lRec, "0000000") & "PAYORDD  93AUN450" & _
                        Right(Format(rScad(i).Item("sc_conto"), "000000000"), 9) & _
                        rScad(i).Item("sc_annpar").ToString & _
                        rScad(i).Item("sc_alfpar").ToString & _
                        Right(Format(rScad(i).Item("sc_numpar"), "000000"), 6) & _
                        Right(Format(rScad(i).Item("sc_numrata"), "00"), 2) & Space(12)
                strRecord &= " 9 " & Space(14) & Space(14) & Space(14)
                ' The domestic/foreign flag worked out above goes into H1.
                strRecord &= strStatobanc & " "
                strRecord &= Space(3) & Space(3) & Space(5)
                lProgRec += 1
                sw.WriteLine(strRecord)

                ' P1 carries the amount: sc_importoda for local currency, otherwise sc_impvalda.
                ' dTotBon adds the same value so the trailer total matches. Format gives 15
                ' integer digits, and the decimal separator depends on the current culture.
                strRecord = " P1" & Format(lRec, "0000000") & "9  "
                If lCodValFor = 0 Then
                    strRecord &= Format(rScad(i).Item("sc_importoda"), "000000000000000.00")
                    dTotBon += NTSCDec(rScad(i).Item("sc_importoda"))
                Else
                    strRecord &= Format(rScad(i).Item("sc_impvalda"), "000000000000000.00")
                    dTotBon += NTSCDec(rScad(i).Item("sc_impvalda"))
                End If
                ' The currency code is padded or cut to exactly three characters.
                strRecord &= Left(strCodValFor & "   ", 3)
                strRecord &= Space(18) & Space(18) & Space(11) & Space(38) & " "
                lProgRec += 1
                sw.WriteLine(strRecord)

                ' PH layout: company IBAN (34), company SWIFT (11), filler (5), beneficiary IBAN
                ' (34), beneficiary SWIFT (11), filler (15).
                strRecord = " PH" & Format(lRec, "0000000")
                strRecord &= Left(strIban & Space(34), 34)
                strRecord &= Left(strCodInt & Space(11), 11)
                strRecord &= Space(5)
                strRecord &= Left(strIbanBenef & Space(34), 34)
                strRecord &= Left(strSwift & Space(11), 11)
                strRecord &= Space(15)
                lProgRec += 1
                sw.WriteLine(strRecord)

                strRecord = " P5" & Format(lRec, "0000000") & "BE "
                ' P5 holds the beneficiary's name, address and city from the ANAGRA row for
                ' sc_conto. If that row is missing, Rows(0) throws, and the outer Catch rethrows
                ' the error.
                oCldComm.ValCodiceDb(rScad(i).Item("sc_conto").ToString, strDitta, "ANAGRA", "N", "", tabanag, "", "", "")
                ' The two description fields are joined, passed through ConvStrFileAbi, then
                ' padded or cut to 35 characters.
                strRecord &= Left(ConvStrFileAbi(NTSCStr(tabanag.Rows(0).Item("an_descr1")) & NTSCStr(tabanag.Rows(0).Item("an_descr2"))) & Space(35), 35)
                strRecord &= Left(ConvStrFileAbi(NTSCStr(tabanag.Rows(0).Item("an_indir"))) & Space(35), 35)
                strRecord &= Left(ConvStrFileAbi(NTSCStr(tabanag.Rows(0).Item("an_citta"))) & Space(32), 32)
                strRecord &= Space(5)
                lProgRec += 1
                sw.WriteLine(strRecord)

                ' P8 holds document data: the literal "380", the item number followed by the
                ' series in 17 characters, the literal "171", the document date as yyyyMMdd, the
                ' literal "102", then filler.
                strRecord = " P8" & Format(lRec, "0000000") & "380" & Left(rScad(i).Item("sc_numpar").ToString & NTSCStr(rScad(i).Item("sc_alfpar")) & Space(17), 17) & "171" & Format(NTSCDate(rScad(i).Item("sc_datdoc")), "yyyyMMdd") & "102" & Space(16) & Space(34) & Space(26)
                lProgRec += 1
                sw.WriteLine(strRecord)

                strRecord = " P9" & Format(lRec, "0000000") & "ZZ RA "
                ' When sc_tipcvs is blank, the code is chosen from sc_importoda even for
                ' foreign-currency items. For example, 12500 gives "INF" and 12500.01 gives "EMI".
                If NTSCStr(rScad(i).Item("sc_tipcvs")) = " " Or NTSCStr(rScad(i).Item("sc_tipcvs")) = "" Then
                    If CDbl(rScad(i).Item("sc_importoda")) > 12500 Then
                        strRecord &= "EMI"
                    Else
                        strRecord &= "INF"
                    End If
                Else
                    strRecord &= NTSCStr(rScad(i).Item("sc_tipcvs"))
                End If

                ' These fields are always written as zeros or blanks.
                strRecord &= "".PadLeft(8, "0"c) _
                & "".PadLeft(8, "0"c) _
                & "".PadLeft(7, "0"c) _
                & Space(12) _
                & Space(5)

                ' A missing currency reason code only warns; its 5-character field is then written
                ' as blanks.
                If NTSCStr(rScad(i).Item("sc_cauval")) = "" Then
                    strErr &= vbCrLf & oApp.Tr(Me, 128939609404318069, "Attenzione!" & vbCrLf & "Il bonifico estero generato per:" & vbCrLf _
                                          & "  Numero conto..: |'" & NTSCStr(rScad(i).Item("sc_conto")) & "'|" & vbCrLf & "  Anno partita..: |'" & NTSCStr(rScad(i).Item("sc_annpar")) & "'|" & vbCrLf _
                                          & "  Serie partita.: |'" & NTSCStr(rScad(i).Item("sc_alfpar")) & "'|" & vbCrLf & "  Numero partita: |'" & NTSCStr(rScad(i).Item("sc_numpar")) & "'|" & vbCrLf _
                                          & "  Numero rata...: |'" & NTSCStr(rScad(i).Item("sc_numrata")) & "'|" & vbCrLf & "Non possiede una causale valutaria valida (scaden.sc_cauval).")
                End If
                strRecord &= Left(NTSCStr(rScad(i).Item("sc_cauval")) & Space(5), 5) _
                & "".PadLeft(15, "0"c) _
                & ",00  " _
                & "".PadLeft(15, "0"c) _
                & ",00"
                ' A country code of 0 warns and is written as "000"; Right pads a value such as 54
                ' to "054".
                nCod770 = oCldComm.GenAnagraCod770BonifEst(strDitta, NTSCInt(rScad(i).Item("sc_conto")))
                If nCod770 = 0 Then
                    strErr &= vbCrLf & oApp.Tr(Me, 128939609467445089, "Attenzione!" & vbCrLf & "Il bonifico estero generato per:" & vbCrLf _
                                          & "  Numero conto..: |'" & NTSCStr(rScad(i).Item("sc_conto")) & "'|" & vbCrLf & "  Anno partita..: |'" & NTSCStr(rScad(i).Item("sc_annpar")) & "'|" & vbCrLf _
                                          & "  Serie partita.: |'" & NTSCStr(rScad(i).Item("sc_alfpar")) & "'|" & vbCrLf & "  Numero partita: |'" & NTSCStr(rScad(i).Item("sc_numpar")) & "'|" & vbCrLf _
                                          & "  Numero rata...: |'" & NTSCStr(rScad(i).Item("sc_numrata")) & "'|" & vbCrLf & "Non possiede un codice paese del Fornirore beneficiario valido (tabstat.tb_cod770).")
                End If
                strRecord &= Right("000" & nCod770, 3) & Space(15)
                lProgRec += 1
                sw.WriteLine(strRecord)
                ' lRec advances once per due item, only after all six of its records are written.
                lRec = lRec + 1
            Next

            ' Trailer fields: lRec - 1 is the number of due items, and lProgRec + 1 counts every
            ' record including the trailer. For example, two items end with lRec = 3, which writes
            ' 2, and lProgRec = 1 + 12 = 13, which writes 14.
            sw.WriteLine(" EF" & _
            Left(NTSCStr(tabban.Rows(0).Item("tb_rifriba")) & "     ", 5) & _
            Right("00000" & NTSCStr(tabban.Rows(0).Item("tb_abi")), 5) & _
            NTSCDate(strDtdist).ToString("ddMMyy") & _
            Left(strRifDistinta & Space(20), 20) & _
            "".PadLeft(6) & Format(lRec - 1, "0000000") & Space(12) & Format(dTotBon, "000000000000000.00") & Format(lProgRec + 1, "0000000") & Space(25) & "".PadLeft(6))
            ' The writer is flushed and closed before the copy, so the copy gets the complete
            ' file.
            sw.Flush()
            sw.Close()

            ' strEstBon is reused here for the copy folder. Its trailing backslash is dropped before
            ' the join, so a "\\server" share keeps its own.
            strEstBon = oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "FileABICBICopiaIn", "", " ", "").Trim
            If strEstBon <> "" Then
                ' Any copy failure is ignored: the generated file stays in place and strNomeFile
                ' keeps only its path.
                Try
                    File.Copy(strNomeFile, strEstBon.TrimEnd("\"c) & "\" & strNomeFileAbi, True)
                    ' After a successful copy, strNomeFile holds two lines, the path and a note,
                    ' so callers receive more than a bare path.
                    strNomeFile &= vbCrLf & "e copiato in " & strEstBon.TrimEnd("\"c) & "\" & strNomeFileAbi
                Catch e As Exception
                End Try
            End If
            Return (True)
        Catch ex As Exception
            ' The writer is closed so the partly written file is released. The error is then
            ' rethrown as NTSException built by GestError.
            If Not sw Is Nothing Then sw.Close()
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        Finally
            ' The Finally block runs on every exit, including the early False returns, and empties
            ' the tables used here.
            tabscad.Clear()
            dttAnaz.Clear()
            tabban.Clear()
        End Try
    End Function
End Class
