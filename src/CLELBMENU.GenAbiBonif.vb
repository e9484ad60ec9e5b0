' Writes a distribution's payment orders into a fixed-width text file of 120-character records, or
' hands the whole job to GenAbiBonifSepa when the user answers yes to the SEPA prompt. The
' currency code and the ordering bank's coordinates are checked first, and any failure there
' returns False before the file is opened. It then writes one header, eight records (10, 16, 17,
' 20, 30, 40, 50, 70) for each row of dttScaden, and an EF trailer with counts and totals.
' Problems with a single item are appended to strErr and do not stop the file, and any exception
' closes the writer and is rethrown as SOLNONEXException.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports System.IO

Partial Public Class CLELBMENU
  Inherits CLE__BASN

  ''' <summary>
  ''' Returns True once the file is written, even when strErr has collected warnings about single
  ''' items, so callers must check strErr too. strNomeFile receives the full path of the file.
  ''' dttScaden is cleared afterwards in grouped mode. The module member nValuta, together with
  ''' oApp.ValutaCorrente, decides the currency code and how amounts are scaled.
  ''' </summary>
  Public Overridable Function GenAbiBonif(ByVal strDitta As String, ByVal strOperat As String, ByVal strDtdist As String, ByVal strDtvalbon As String, _
    ByRef strNomeFile As String, ByVal strTipoScadenze As String, ByVal strTippaga As String, _
    ByVal nDistAnno As Integer, ByVal lDistNum As Integer, ByVal strPnint As String, _
    ByVal bPrefissaFileAbiConDitta As Boolean, ByVal bOldPrefixBonif As Boolean, ByVal bRaggruppaBonificiForn As Boolean, _
    ByRef dttAnaz As DataTable, ByRef dttTabbanc As DataTable, ByRef dttScaden As DataTable, _
    ByVal strPathFileAbi As String, ByVal bDataScadInDataValBenef As Boolean, ByRef strErr As String) As Boolean

    ' Set from the BSCGDIST setting. When on, it lets the item description fill the free part of
    ' record 50, but only for items that have neither CUP nor CIG.
    Dim bAccodaCIGCUPPinDescr As Boolean = False
    Dim bFileCBInumdoc9Char As Boolean
    Dim dImpAtt As Decimal = 0, dTotDista As Decimal = 0
    Dim drwScaden As DataRow() = Nothing
    Dim dttClien As DataTable = New DataTable, dttDestDiv As DataTable = New DataTable, dttCausa As DataTable = New DataTable
    Dim evnt As SOLNONEXEventArgs = Nothing
    Dim lRecDistent As Integer = 0, nAbi As Integer, nCab As Integer, lCons As Integer = 0, lConta As Integer = 0
    Dim nCausa As Integer = 0
    Dim nLenNumDoc As Integer
    Dim strDataStart As String = "", strDataPunt As String = ""
    Dim strCap As String = "", strCsbf As String, strNumCC As String, strCin As String
    Dim strLoc As String = "", strRags1 As String = "", strRags2 As String = "", strExt As String = ".asc"
    Dim strIbanBenef As String, strIbanOrd As String, strCodValuta As String = "", strIndir As String = ""
    Dim strFileName As String = "", strRifDistinta As String = "", strPariva As String = "", strAzpariva As String = ""
    Dim strPrefisso As String = "", strProv As String = "", strRifRiba As String, strPrefCausDoc As String, strStato As String = ""
    Dim strDescrEstesaBenef As String = ""
    Dim objStreamWr As StreamWriter = Nothing

    ' Read through strDittaCorrente rather than strDitta. The "0" default makes it False, so
    ' document numbers stay 5 characters wide unless the setting is on.
    bFileCBInumdoc9Char = CBool(oCldComm.GetSettingBusDitt(strDittaCorrente, "OPZIONI", ".", ".", "FileCBInumdoc9Char", "0", " ", "0"))

    ' The width and prefix pair are chosen so record 50 keeps its layout. "RIF. VS. FATT. N. " is
    ' 18 characters plus 5 digits, and "RIF.VS.FAT.N. " is 14 characters plus 9 digits, so both
    ' give 23.
    nLenNumDoc = 5

    strPrefCausDoc = "RIF. VS. FATT. N. "

    Try
      evnt = New SOLNONEXEventArgs("MSG_YESNO", oApp.Tr(Me, 130220835937588402, "Generazione BONIFICO secondo il tracciato SEPA (SI) o con il vecchio tracciato (NO)?"))
      ThrowRemoteEvent(evnt)
      ' A yes answer delegates everything. bOldPrefixBonif is not passed on, and False is passed
      ' where bDataScadInDataValBenef would go, so those two options only affect this older
      ' layout.
      If evnt.RetValue = "YES" Then Return GenAbiBonifSepa(strDitta, strOperat, strDtdist, strDtvalbon, strNomeFile, strTipoScadenze, strTippaga, nDistAnno, lDistNum, strPnint, bPrefissaFileAbiConDitta, bRaggruppaBonificiForn, dttAnaz, dttTabbanc, dttScaden, strPathFileAbi, False, strErr)

      If bFileCBInumdoc9Char Then
        nLenNumDoc = 9
        strPrefCausDoc = "RIF.VS.FAT.N. "
      End If

      ' Accoda alla causale del bonifico il CUP o CIG presente nelle fatture?
      bAccodaCIGCUPPinDescr = CBool(ocldBase.GetSettingBus("BSCGDIST", "OPZIONI", ".", "AccodaCIGCUPPinDescr", "0", " ", "0"))

      ' The setting falls back to ".asc". strExt is reused further down for the copy folder
      ' setting, once it is no longer needed as the extension.
      strExt = oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "FileABICBIEstensioneFile", ".asc", " ", ".asc")
      If bPrefissaFileAbiConDitta Then
        ' Example: strDitta "ABC", lDistNum 42 and the default extension give "ABC_Bon00042.asc".
        ' Without the company prefix the name is "Bon00042.asc".
        strFileName = strDitta & "_Bon" & Format(lDistNum, "00000") & strExt
      Else
        strFileName = "Bon" & Format(lDistNum, "00000") & strExt
      End If

      ' strPathFileAbi is joined to the name without a separator, so it must already end with one.
      strNomeFile = strPathFileAbi & strFileName

      ' Only a EUR application currency is accepted. nValuta 0 gives code "E" and amounts taken
      ' from sc_importoda in cents. nValuta 100 gives code "I" and sc_impvalda used as it is. The
      ' code is written near the end of the header, record 10 and the trailer.
      If oApp.ValutaCorrente = "EUR" Then
        Select Case nValuta
          Case 0
            strCodValuta = "E"
          Case 100
            strCodValuta = "I"
          Case Else
            strErr &= vbCrLf & oApp.Tr(Me, 130408994163370221, "Codice valuta non valido per generazione file Bonifici." & vbCrLf & "Codici valuta consentiti: '0' o '100'.")
            Return False
        End Select
      Else
        strErr &= vbCrLf & oApp.Tr(Me, 130408994181925904, "Codice valuta non valido per generazione file Bonifici." & vbCrLf & "Codici valuta consentiti: '0' o '100'.")
        Return False
      End If

      ' Only the first row of dttTabbanc and dttAnaz is used. An empty table throws, and the outer
      ' Catch rethrows it as SOLNONEXException.
      nAbi = NTSCInt(dttTabbanc.Rows(0).Item("tb_abi"))
      nCab = NTSCInt(dttTabbanc.Rows(0).Item("tb_cab"))
      strRifRiba = Trim(NTSCStr(dttTabbanc.Rows(0).Item("tb_rifriba")))
      strCsbf = Trim(NTSCStr(dttTabbanc.Rows(0).Item("tb_csbf")))

      ' Verifica che siano valorizzati i dati del conto bancario della ns. banca
      If NTSCStr(dttTabbanc.Rows(0).Item("tb_prefiban")) = "" Then
        strErr &= vbCrLf & oApp.Tr(Me, 128939607639574099, "Non è indicato il 'prefisso IBAN' nel cod. ns. banca |" & dttTabbanc.Rows(0).Item("tb_codbanc").ToString & "|")
        Return False
      End If

      ' The prefix must be exactly 4 characters, because strIbanOrd relies on it to reach 27
      ' characters.
      If Len(NTSCStr(dttTabbanc.Rows(0).Item("tb_prefiban"))) <> 4 Then
        strErr &= vbCrLf & oApp.Tr(Me, 128939607826767589, "Il 'prefisso IBAN' nel cod. ns. banca |" & dttTabbanc.Rows(0).Item("tb_codbanc").ToString & "| deve essere di 4 caratteri")
        Return False
      ElseIf (Left(NTSCStr(dttTabbanc.Rows(0).Item("tb_prefiban")), 2) <> "IT") And _
             (Left(NTSCStr(dttTabbanc.Rows(0).Item("tb_prefiban")), 2) <> "SM") Then
        strErr &= vbCrLf & oApp.Tr(Me, 128939608200060784, "Il 'prefisso IBAN' nel cod. ns. banca |" & dttTabbanc.Rows(0).Item("tb_codbanc").ToString & "| deve iniziare con i caratteri IT o SM.")
        Return False
      End If

      If NTSCStr(dttTabbanc.Rows(0).Item("tb_cin")) = "" Then
        strErr &= vbCrLf & oApp.Tr(Me, 128939608329596179, "Non è indicato il 'CIN' nel cod. ns. banca |" & dttTabbanc.Rows(0).Item("tb_codbanc").ToString & "|")
        Return False
      End If
      If nAbi = 0 Then
        strErr &= vbCrLf & oApp.Tr(Me, 128939608841956324, "Non è indicato il cod. 'ABI banca' nel cod. ns. banca |" & dttTabbanc.Rows(0).Item("tb_codbanc").ToString & "|")
        Return False
      End If
      If nCab = 0 Then
        strErr &= vbCrLf & oApp.Tr(Me, 128939608974304309, "Non è indicato il cod. 'CAB filiale' nel cod. ns. banca |" & dttTabbanc.Rows(0).Item("tb_codbanc").ToString & "|")
        Return False
      End If
      ' Once all checks pass, the ordering IBAN is assembled. Example: prefix "IT60", CIN "X", ABI
      ' 5428, CAB 11101 and account "123456" give "IT60X" + "05428" + "11101" + "000000123456", 27
      ' characters. An account longer than 12 characters keeps only its last 12.
      If strCsbf = "" Then
        strErr &= vbCrLf & oApp.Tr(Me, 128939609273532634, "Non è indicato il 'N° C/C' nel cod. ns. banca |" & dttTabbanc.Rows(0).Item("tb_codbanc").ToString & "|")
        Return False
      End If
      ' Prefisso IBAN, CIN, ABI, CAB, N. C/C
      strIbanOrd = NTSCStr(dttTabbanc.Rows(0).Item("tb_prefiban")) & _
                   NTSCStr(dttTabbanc.Rows(0).Item("tb_cin")) & _
                   Microsoft.VisualBasic.Right("00000" & CStr(nAbi), 5) & _
                   Microsoft.VisualBasic.Right("00000" & CStr(nCab), 5) & _
                   Microsoft.VisualBasic.Right("000000000000" & strCsbf, 12)

      strAzpariva = ""
      ' The ordering company is identified by its VAT number, or by its fiscal code when the VAT
      ' field is empty. This value goes into every record 20.
      If NTSCStr(dttAnaz.Rows(0).Item("tb_azpiva")) <> "" Then strAzpariva = NTSCStr(dttAnaz.Rows(0).Item("tb_azpiva")) Else strAzpariva = NTSCStr(dttAnaz.Rows(0).Item("tb_azcodf"))

      If System.IO.File.Exists(strNomeFile) Then
        System.IO.File.Delete(strNomeFile)
      End If

      ' The file is opened in overwrite mode after any old copy has been deleted. From here on the
      ' outer Catch is responsible for closing it.
      objStreamWr = New StreamWriter(strNomeFile, False)

      ' bOldPrefixBonif only chooses the three-character code of the header record. The trailer
      ' always starts with " EF".
      If bOldPrefixBonif Then
        strPrefisso = " HR"
      Else
        strPrefisso = " PC"
      End If
      ' With a four-digit year the reference fills exactly 20 characters: "Dist. " (6), 9 digits,
      ' "-" and 4 digits. Anything longer is cut.
      strRifDistinta = Left("Dist. " & Format(lDistNum, "000000000") & "-" & nDistAnno.ToString, 20)
      ' Header layout: 3 + 5 (rifriba) + 5 (ABI) + 6 (ddMMyy) + 20 (reference) + 74 blanks + 1
      ' (currency) + 6 blanks = 120 characters.
      objStreamWr.WriteLine(strPrefisso & Left(strRifRiba & "     ", 5) & Microsoft.VisualBasic.Right("00000" & NTSCStr(nAbi), 5) & NTSCDate(strDtdist).ToString("ddMMyy") & Left(strRifDistinta & Space(20), 20) _
                            & "".PadLeft(74) & strCodValuta & "".PadLeft(6))

      ' lConta counts the lines of the file: 1 for the header, plus 8 per item, plus 1 added when
      ' the trailer is written. lCons numbers the items starting from 1. Example: 3 items give
      ' lConta 25, a trailer count of 26, and lCons - 1 = 3.
      lConta = 1
      lCons = 1

      dTotDista = 0

      ' Select with no filter returns every row of dttScaden, in table order, as an array.
      drwScaden = dttScaden.Select

      ' Ciclo sulle scadenze
      For lRecDistent = 0 To drwScaden.Length - 1

        With drwScaden(lRecDistent)
          ' A missing ABI or CAB only adds a warning. The item is still written, with zeros in
          ' those positions.
          If NTSCInt(.Item("sc_abi")) = 0 Or NTSCInt(.Item("sc_cab")) = 0 Then
            strErr &= vbCrLf & oApp.Tr(Me, 128939605464504499, "Attenzione! Codice ABI e/o CAB mancante per la scadenza al |" & _
                                                                NTSCDate(.Item("sc_datsca")).ToShortDateString & "| di conto/controp. |" & _
                                                                .Item("sc_conto").ToString & "/" & _
                                                                .Item("sc_controp").ToString & "|.")
          End If

          strCin = Trim(NTSCStr(.Item("sc_cin")))
          strNumCC = UCase(NTSCStr(.Item("sc_numcc"))).Trim

          ' Accounts may carry the CIN after a '#'. Example: "123456#X" gives account "123456" and
          ' CIN "X". The CIN is taken from the account only when sc_cin is not a single letter
          ' A-Z. A leading '#' leaves the account empty, which is reported just below.
          If InStr(strNumCC, "#") > 0 Then
            If InStr(strNumCC, "#") < Len(strNumCC) Then
              If Not strCin Like "[A-Z]" Or strNumCC = "" Then
                strCin = Mid(strNumCC, InStr(strNumCC, "#") + 1, 1)
              End If
            End If
            If InStr(strNumCC, "#") > 1 Then
              strNumCC = Left(strNumCC, InStr(strNumCC, "#") - 1)
            Else
              strNumCC = "" ' Errore: niente prima del carattere #
            End If
          End If

          ' Only warns. An empty account is written as twelve zeros, and a longer one is cut to
          ' its last 12 characters by the Right calls.
          If strNumCC = "" Or Len(strNumCC) > 12 Then
            strErr &= vbCrLf & oApp.Tr(Me, 128383214084408000, "Attenzione! numero conto corrente non corretto |'" & NTSCStr(.Item("sc_numcc")) & "'| per la scadenza al |" & NTSCStr(.Item("sc_datsca")) & "| di conto/controp. |" & .Item("sc_conto").ToString & "/" & .Item("sc_controp").ToString & "|." & vbCrLf & vbCrLf & "Non rispetta la convenzione adottata: max 12 caratteri per il num. conto corrente.")
          End If

          ' Like "[A-Z]" requires exactly one character, so an empty CIN or a two-letter CIN also
          ' produces this warning.
          If Not strCin Like "[A-Z]" Then
            strErr &= vbCrLf & oApp.Tr(Me, 128383215354092000, "Attenzione! il carattere di controllo CIN deve essere un carattere alfabetico A-Z per la scadenza al |" & NTSCStr(.Item("sc_datsca")) & "| di conto/controp. |" & .Item("sc_conto").ToString & "/" & .Item("sc_controp").ToString & "|.")
          End If
          ' strIbanBenef holds the beneficiary IBAN prefix until it is extended to the 27-char
          ' coordinates below.
          strIbanBenef = Trim(NTSCStr(.Item("sc_prefiban"))).ToUpper
          If strIbanBenef = "" Then
            strErr &= vbCrLf & oApp.Tr(Me, 128383216118180000, "Attenzione! Non è indicato il 'prefisso IBAN' per la scadenza al |" & NTSCStr(.Item("sc_datsca")) & "| di conto/controp. |" & .Item("sc_conto").ToString & "/" & .Item("sc_controp").ToString & "|.")
          End If
          If Len(strIbanBenef) <> 4 Then
            strErr &= vbCrLf & oApp.Tr(Me, 128383216324724000, "Attenzione! Il 'prefisso IBAN', per la scadenza al |" & NTSCStr(.Item("sc_datsca")) & "| di conto/controp. |" & .Item("sc_conto").ToString & "/" & .Item("sc_controp").ToString & "| deve essere di 4 caratteri")
          End If
          If (Left(strIbanBenef, 2) <> "IT") And (Left(strIbanBenef, 2) <> "SM") Then
            strErr &= vbCrLf & oApp.Tr(Me, 128383216438136000, "Attenzione! Il 'prefisso IBAN', per la scadenza al |" & NTSCStr(.Item("sc_datsca")) & "| di conto/controp. |" & .Item("sc_conto").ToString & "/" & .Item("sc_controp").ToString & "|, deve iniziare con i caratteri IT o SM.")
          End If

          ' Built like strIbanOrd. If the prefix is not 4 characters or the CIN is not 1
          ' character, the result is not 27 characters long, and record 17 then pads or cuts it to
          ' 27.
          strIbanBenef = strIbanBenef & strCin & _
                        Microsoft.VisualBasic.Right("00000" & CStr(NTSCInt(.Item("sc_abi"))), 5) & _
                        Microsoft.VisualBasic.Right("00000" & CStr(NTSCInt(.Item("sc_cab"))), 5) & _
                        Microsoft.VisualBasic.Right("000000000000" & strNumCC, 12)

          ' Example: with nValuta 0, an amount of 123.45 becomes 12345. Format "0000000000000"
          ' then writes it as 13 digits with no decimals. Any other nValuta value never reaches
          ' this point, because of the check above.
          Select Case nValuta
            Case 0
              dImpAtt = NTSCDec(.Item("sc_importoda")) * 100
            Case 100
              dImpAtt = NTSCDec(.Item("sc_impvalda"))
          End Select

          ' Anagrafica per ragione sociale e codice fiscale del beneficiario
          If (.Item("sc_tippaga").ToString = "1" Or .Item("sc_tippaga").ToString = "2") And .Item("sc_darave").ToString = "D" Then
            ' When sc_tippaga is "1" or "2" and sc_darave is "D", the beneficiary's registry code
            ' comes from sc_controp. Otherwise it comes from sc_conto. The same rule picks the
            ' owner code for the alternative destination below.
            Call oCldComm.ValCodiceDb(.Item("sc_controp").ToString, strDitta, "ANAGRA", "N", , dttClien)
          Else
            Call oCldComm.ValCodiceDb(.Item("sc_conto").ToString, strDitta, "ANAGRA", "N", , dttClien)
          End If

          ' When no registry row is found, every beneficiary field is blanked, so data from the
          ' previous item is not carried into this one.
          If dttClien.Rows.Count > 0 Then

            strRags1 = ConvStrFileAbi(NTSCStr(dttClien.Rows(0).Item("an_descr1")))
            strRags2 = ConvStrFileAbi(NTSCStr(dttClien.Rows(0).Item("an_descr2")))
            strIndir = ConvStrFileAbi(NTSCStr(dttClien.Rows(0).Item("an_indir")))
            strCap = NTSCStr(dttClien.Rows(0).Item("an_cap"))
            strLoc = ConvStrFileAbi(NTSCStr(dttClien.Rows(0).Item("an_citta")))
            strProv = NTSCStr(dttClien.Rows(0).Item("an_prov"))
            strStato = NTSCStr(dttClien.Rows(0).Item("an_stato"))
            If NTSCStr(dttClien.Rows(0).Item("an_pariva")) <> "" Then strPariva = NTSCStr(dttClien.Rows(0).Item("an_pariva")) Else strPariva = NTSCStr(dttClien.Rows(0).Item("an_codfis"))
            ' An alternative destination replaces the name, address, postcode, city and province.
            ' It keeps the VAT number or fiscal code from the registry and sets the second name
            ' line and country to a single space.
            If NTSCInt(.Item("sc_coddest")) > 0 Then
              ' Destinatario Diverso
              If (.Item("sc_tippaga").ToString = "1" Or .Item("sc_tippaga").ToString = "2") And
                 .Item("sc_darave").ToString = "D" Then
                Call oCldComm.ValCodiceDb(.Item("sc_coddest").ToString, strDitta, "DESTDIV", "N", , dttDestDiv,
                                               .Item("sc_controp").ToString)
              Else
                Call oCldComm.ValCodiceDb(.Item("sc_coddest").ToString, strDitta, "DESTDIV", "N", , dttDestDiv,
                                               .Item("sc_conto").ToString)
              End If
              If dttDestDiv.Rows.Count > 0 Then
                strRags1 = ConvStrFileAbi(NTSCStr(dttDestDiv.Rows(0).Item("dd_nomdest")))
                strRags2 = " "
                strIndir = ConvStrFileAbi(NTSCStr(dttDestDiv.Rows(0).Item("dd_inddest")))
                strCap = NTSCStr(dttDestDiv.Rows(0).Item("dd_capdest"))
                strLoc = ConvStrFileAbi(NTSCStr(dttDestDiv.Rows(0).Item("dd_locdest")))
                strProv = NTSCStr(dttDestDiv.Rows(0).Item("dd_prodest"))
                strStato = " "
              End If
            End If
          Else
            strRags1 = ""
            strRags2 = ""
            strIndir = ""
            strCap = ""
            strLoc = ""
            strProv = ""
            strStato = ""
            strPariva = ""
          End If

          ' The value date is strDtvalbon when given, otherwise the item's due date, in ddMMyy.
          ' With bDataScadInDataValBenef the date moves to the second date field, and the first
          ' becomes "000000".
          strDataStart = IIf(strDtvalbon = "", NTSCDate(.Item("sc_datsca")).ToString("ddMMyy"), NTSCDate(strDtvalbon).ToString("ddMMyy")).ToString
          strDataPunt = "000000"
          If bDataScadInDataValBenef Then
            strDataPunt = strDataStart
            strDataStart = "000000"
          End If

          ' Record 10 layout: code and 7-digit sequence (10), 6 blanks, two dates (12), "48000",
          ' 13-digit amount, "+", ordering ABI/CAB/account (22), beneficiary ABI/CAB/account (22),
          ' rifriba (5), "5", 16-digit sc_conto, 6 blanks and the currency code, for 120
          ' characters in all.
          objStreamWr.WriteLine(" 10" & Format(lCons, "0000000") & "      " & strDataStart & strDataPunt & "48000" & Format(dImpAtt, "0000000000000") & "+" & _
                                Microsoft.VisualBasic.Right("00000" & NTSCStr(nAbi), 5) & _
                                Microsoft.VisualBasic.Right("00000" & NTSCStr(nCab), 5) & _
                                Microsoft.VisualBasic.Right("".PadLeft(12, "0"c) & strCsbf, 12) & _
                                Microsoft.VisualBasic.Right(Format(.Item("sc_abi"), "00000"), 5) & _
                                Microsoft.VisualBasic.Right(Format(.Item("sc_cab"), "00000"), 5) & _
                                Microsoft.VisualBasic.Right("".PadLeft(12, "0"c) & strNumCC, 12) & _
                                Left(strRifRiba & "     ", 5) & _
                                "5" & _
                                Format(.Item("sc_conto"), "0000000000000000") & _
                                "      " & strCodValuta)

          ' Records 16 and 17 carry the ordering and beneficiary IBANs. Each is padded or cut to
          ' 27 characters, followed by 83 blanks.
          objStreamWr.WriteLine(" 16" & Format(lCons, "0000000") & _
          Left(strIbanOrd & "".PadLeft(27), 27) & _
          "".PadLeft(7) & _
          "".PadLeft(76))

          objStreamWr.WriteLine(" 17" & Format(lCons, "0000000") & Left(strIbanBenef & "".PadLeft(27), 27) & "".PadLeft(7) & "".PadLeft(76))

          ' Record 20 repeats the ordering company from the first row of dttAnaz for every item.
          ' Its two name lines are joined with a space and cut to 30 characters, followed by
          ' address (30), city (30) and VAT number or fiscal code (16).
          objStreamWr.WriteLine(" 20" & Format(lCons, "0000000") & Left(ConvStrFileAbi(dttAnaz.Rows(0).Item("tb_azrags1").ToString) & " " & ConvStrFileAbi(dttAnaz.Rows(0).Item("tb_azrags2").ToString) & Space(30), 30) & Left(ConvStrFileAbi(dttAnaz.Rows(0).Item("tb_azindir").ToString) & Space(30), 30) & Left(ConvStrFileAbi(dttAnaz.Rows(0).Item("tb_azcitta").ToString) & Space(30), 30) & Left(strAzpariva & Space(16), 16) & Space(4))

          ' Record 30 holds the beneficiary's two name lines, 30 blank characters where record 20
          ' has an address, and the beneficiary's VAT number or fiscal code.
          objStreamWr.WriteLine(" 30" & Format(lCons, "0000000") & Left(strRags1 & Space(30), 30) & Left(strRags2 & Space(30), 30) & Space(30) & Left(strPariva & Space(16), 16) & Space(4))

          ' An empty postcode also fails IsNumeric, so it too gets the warning and "00000".
          ' Example: "123" becomes "00123", and "123456" keeps only "12345".
          If Not IsNumeric(strCap) Then
            strErr &= vbCrLf & oApp.Tr(Me, 129307661833396095, "Attenzione: il CAP relativo al Conto '|" & .Item("sc_conto").ToString & "|' è sbagliato (non è un numero reale). Pertanto sarà generato il file con un CAP a zero.")
            strCap = "00000"
          Else
            strCap = strCap.PadLeft(5, "0"c).Substring(0, 5)
          End If

          ' Record 40 layout: address (30), postcode re-formatted to 5 digits, city (23), province
          ' (2), two beneficiary bank descriptions (20 each) and 10 blanks.
          objStreamWr.WriteLine(" 40" & Format(lCons, "0000000") & Left(strIndir & "".PadLeft(30), 30) & Format(Val(strCap), "00000") & Left(strLoc & "".PadLeft(23), 23) & Left(strProv & "".PadLeft(2), 2) & Left(ConvStrFileAbi(NTSCStr(.Item("sc_banc1"))) & "".PadLeft(20), 20) & Left(ConvStrFileAbi(NTSCStr(.Item("sc_banc2"))) & "".PadLeft(20), 20) & "".PadLeft(10))

          ' Causale in tabcauc: se ha un numero di registrazione 2 si usano i riferimenti della partita
          nCausa = NTSCInt(.Item("sc_causale"))
          ' When the reason code is not 0, its tb_numregi2 decides the references. A non-zero
          ' value switches record 50 from sc_numdoc/sc_alfdoc to sc_numpar/sc_alfpar. An unknown
          ' code leaves dttCausa empty, and Rows(0) then throws into the outer Catch.
          If nCausa <> 0 Then
            Call oCldComm.ValCodiceDb(.Item("sc_causale").ToString, strDitta, "TABCAUC", "N", , dttCausa)
            nCausa = NTSCInt(dttCausa.Rows(0).Item("tb_numregi2"))
          End If

          ' In grouped mode a row with nrec greater than 1 stands for several documents. Only its
          ' own reference is written, followed by " e altre" and 39 blanks, so the free part still
          ' totals 72 characters.
          If bRaggruppaBonificiForn Then

            If NTSCInt(.Item("nrec")) > 1 Then
              ' " e altre"
              objStreamWr.WriteLine(" 50" & Format(lCons, "0000000") & strPrefCausDoc & Microsoft.VisualBasic.Right("".PadLeft(nLenNumDoc) & CStr(IIf(nCausa = 0, .Item("sc_numdoc"), .Item("sc_numpar"))), nLenNumDoc) & IIf(Trim(NTSCStr(IIf(nCausa = 0, .Item("sc_alfdoc"), .Item("sc_alfpar")))) = "", "  ", "/" & Left(IIf(nCausa = 0, .Item("sc_alfdoc"), .Item("sc_alfpar")).ToString, 1)).ToString & " DEL " & NTSCDate(.Item("sc_datdoc")).ToString("dd/MM/yy") & " e altre" & "".PadLeft(39) & "".PadLeft(25))
            Else
              objStreamWr.WriteLine(" 50" & Format(lCons, "0000000") & strPrefCausDoc & Microsoft.VisualBasic.Right("".PadLeft(nLenNumDoc) & CStr(IIf(nCausa = 0, .Item("sc_numdoc"), .Item("sc_numpar"))), nLenNumDoc) & IIf(Trim(NTSCStr(IIf(nCausa = 0, .Item("sc_alfdoc"), .Item("sc_alfpar")))) = "", "  ", "/" & Left(IIf(nCausa = 0, .Item("sc_alfdoc"), .Item("sc_alfpar")).ToString, 1)).ToString & " DEL " & NTSCDate(.Item("sc_datdoc")).ToString("dd/MM/yy") & "".PadLeft(47) & "".PadLeft(25))
            End If
          Else
            ' The free part of record 50 is always 72 characters. CUP/CIG text is cut to 42 and
            ' followed by 30 blanks. The description option applies only when both CUP and CIG are
            ' empty, and then gives a space plus 41 characters of sc_descr.
            strDescrEstesaBenef = "".PadLeft(47) & "".PadLeft(25)
            If (NTSCStr(.Item("sc_cup")).Trim <> "") Or (NTSCStr(.Item("sc_cig")).Trim <> "") Then
              strDescrEstesaBenef = " " & oApp.Tr(Me, 130474020821595303, "CUP:") & NTSCStr(.Item("sc_cup")).Trim & " " & _
                               oApp.Tr(Me, 130474020835394863, "CIG:") & NTSCStr(.Item("sc_cig")).Trim
              strDescrEstesaBenef = strDescrEstesaBenef.PadRight(42).Substring(0, 42) & "".PadLeft(5) & "".PadLeft(25)
            End If
            If bAccodaCIGCUPPinDescr And NTSCStr(.Item("sc_cig")).Trim = "" And _
                                       NTSCStr(.Item("sc_cup")).Trim = "" Then
              strDescrEstesaBenef = " " & NTSCStr(.Item("sc_descr")).PadRight(41, " "c).Substring(0, 41) & "".PadLeft(5) & "".PadLeft(25)
            End If

            ' Example: with width 5, document 123 of series "A" dated the 5th of March gives "RIF.
            ' VS. FATT. N.   123/A DEL 05/03/..". A blank series writes two spaces instead of
            ' "/A". Only the first character of the series is used.
            objStreamWr.WriteLine(" 50" & Format(lCons, "0000000") & strPrefCausDoc & Microsoft.VisualBasic.Right("".PadLeft(nLenNumDoc) & CStr(IIf(nCausa = 0, .Item("sc_numdoc"), .Item("sc_numpar"))), nLenNumDoc) & IIf(Trim(NTSCStr(IIf(nCausa = 0, .Item("sc_alfdoc"), .Item("sc_alfpar")))) = "", "  ", "/" & Left(IIf(nCausa = 0, .Item("sc_alfdoc"), .Item("sc_alfpar")).ToString, 1)).ToString & " DEL " & NTSCDate(.Item("sc_datdoc")).ToString("dd/MM/yy") & strDescrEstesaBenef)
          End If

          ' Record 70 puts the CIN, assumed to be 1 character, after 100 blanks, followed by 9
          ' blanks.
          objStreamWr.WriteLine(" 70" & Format(lCons, "0000000") & "".PadLeft(100) & strCin & "".PadLeft(9))

          ' The total adds up the written amounts, so for nValuta 0 it is in cents, which is the
          ' same unit as each record 10.
          dTotDista = dTotDista + dImpAtt

          lConta = lConta + 8
          lCons = lCons + 1
        End With
      Next lRecDistent

      ' Grouped mode empties the caller's dttScaden table once all its rows are in the file.
      If bRaggruppaBonificiForn Then dttScaden.Clear()

      ' Record di coda
      objStreamWr.WriteLine(" EF" & Left(strRifRiba & "     ", 5) & Microsoft.VisualBasic.Right("00000" & NTSCStr(nAbi), 5) & NTSCDate(strDtdist).ToString("ddMMyy") & Left(strRifDistinta & Space(20), 20) & "".PadLeft(6) & Format(lCons - 1, "0000000") & "".PadLeft(15, "0"c) & Format(dTotDista, "000000000000000") & Format(lConta + 1, "0000000") & "".PadLeft(24) & strCodValuta & "".PadLeft(6))

      ' The trailer written above repeats the header's rifriba, ABI, date and reference, then
      ' holds the item count (lCons - 1), 15 zeros, the 15-digit total and the line count (lConta
      ' + 1). Close releases the file so it can be copied below.
      objStreamWr.Flush()
      objStreamWr.Close()

      ' se richiesta copia il file in folder su altro HD
      strExt = oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "FileABICBICopiaIn", "", " ", "").Trim

      ' The copy folder is optional. A trailing backslash is trimmed and then added back. An
      ' existing copy is overwritten, and any failure is ignored, leaving the generated file as it
      ' is.
      If strExt <> "" Then
        Try
          System.IO.File.Copy(strNomeFile, strExt.TrimEnd("\"c) & "\" & strFileName, True)
          ' A successful copy appends a second line to strNomeFile, so callers that show it also
          ' see the copy's path.
          strNomeFile &= vbCrLf & "e copiato in " & strExt.TrimEnd("\"c) & "\" & strFileName
        Catch ex As Exception
          ' Solo warning....
        End Try
      End If

      Return True

    Catch ex As Exception

      ' Se da Errore chiudo l'apertura file
      If Not objStreamWr Is Nothing Then
        ' Closing here releases the file handle. Whatever was already written stays on disk.
        objStreamWr.Close()
      End If

      ' GestError builds the message that is carried by the new SOLNONEXException, so this method
      ' never returns False for an exception.
      Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))

    End Try

  End Function
End Class
