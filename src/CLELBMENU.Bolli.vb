' Works out the total stamp-duty amount for the current document and returns it as a Decimal. A
' custom exit hook can supply the result instead, and the company setting TipoCalcoloBolli ("N",
' "T", "E") switches off all or part of the work. The parameters come from the TABBOTR table. A
' fixed amount may apply for exempt operations, and when bBolli is set and the payment type is
' immediate, each instalment from CalcolaScad also adds a rounded percentage. Instance state
' (oTestata, oPar, nCodese, bBolli, dtDatapag, strTipork, nCodntra, nValuta) must already describe
' the document before the call.
Option Strict Off
Option Explicit On

Imports System
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports SytaVan.CLE__CLN.OSSGC
Imports SytaVan.CLE__CLN.OSPSC
Imports SytaVan.CLE__CLN.OSCSC
Imports SytaVan.CLE__CLN


Partial Public Class CLELBMENU
    Inherits CLE__BASN
    '
    '--- Oggetto colelgara
    '
    'Calcolo Bolli
    '----------------------------------------------------------------------------------------------------
    Public Overridable Function CalcolaBolli(ByVal strDitta As String, ByVal nCodpaga As Integer, ByVal dtDatDoc As Date) As Decimal
        '----------------------------------------------------------------------------------------------------
        Dim dttBolli As New DataTable
        Dim dttPaga As New DataTable
        Dim dttComIva As New DataTable
        ' Accumulator for the result. It starts at 0, may first be set to the fixed
        ' exempt-operation amount, and then has each taxed instalment's amount added to it.
        Dim dTotBolli As Decimal
        Dim bPagaEsenti As Boolean
        Dim dSommaImpEsenti As Decimal
        Dim strErr As String = ""
        'Calcolo scadenza
        Dim oParamCalcScad As New ParamCalcScad
        ' Holds 61 elements (indexes 0 to 60). CalcolaScad fills in one flag per instalment, and
        ' the loop below reads indexes 1 to nNumscad.
        Dim nTiporata() As Integer = New Integer(60) {}
        Dim nNumscad As Integer
        Dim dBollo As Decimal
        Dim dImpscab As Decimal
        'se alla ditta non e' associato un tipo calcolo bolli, allora leggiamo la TABBOTR della ditta 1
        Dim strTipoBolli As String = oCldComm.GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "TipoCalcoloBolli", "X", " ", "X")


        Try
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            'IMPIANTO LA FUNZIONE CUSTOM EXIT POINT
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            Dim MyArgs As System.Collections.ArrayList
            Dim MyRitorno As Object = Nothing
            'Eseguiamo l'EXIT
            MyArgs = New System.Collections.ArrayList(New Object() {strDitta, nCodpaga, dtDatDoc})
            ' When a custom class handles this method, its return value is converted with NTSCDec
            ' and returned, and none of the computation below runs. The arguments are passed in
            ' the order of the signature.
            If CLN__STD.CheckInvokeCustomFunction(Me.CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), MyArgs, MyRitorno) Then
                Return CLN__STD.NTSCDec(MyRitorno)
            End If
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

            'in presenza del settaggio a "Non gestire i Bolli" esce immediatamente azzerando il valore di ritorno
            If strTipoBolli = "N" Then
                ' "N" returns 0 before any table is read. The Finally block still runs and clears
                ' the empty tables.
                CalcolaBolli = 0
                Exit Function
            End If

            ' The lookup key is always "1". Only row 0 of dttBolli is read anywhere below, so
            ' every parameter comes from that one row.
            oCldComm.ValCodiceDb("1", strDitta, "TABBOTR", "N", "", dttBolli, "", "", "")

            ' This exception is raised inside the Try, so the Catch wraps it again through
            ' GestError.
            If dttBolli.Rows.Count = 0 Then
                Throw New NTSException("Impossibile calcolare i Bolli : manca tabella relativa !")
            End If

            ' For documents dated before 26/06/2013, a stored fixed amount of exactly 2 is
            ' replaced by 1.81. AcceptChanges only commits the edit to this in-memory table.
            If dtDatDoc < CLN__STD.IntSetDate("26/06/2013") Then
                If CLN__STD.NTSCDec(dttBolli.Rows(0).Item("tb_impboes")) = 2 Then
                    dttBolli.Rows(0).Item("tb_impboes") = 1.81
                    dttBolli.AcceptChanges()
                End If
            Else
                ' From that date onward, tb_impboes1 replaces tb_impboes when three things hold:
                ' tb_datfinimpboes is not 01/01/1900, tb_impboes1 is non-zero, and the document
                ' date is on or after tb_datfinimpboes. For example, a document dated exactly on
                ' tb_datfinimpboes already takes tb_impboes1.
                If CLN__STD.NTSCDate(dttBolli.Rows(0).Item("tb_datfinimpboes")) <> CLN__STD.IntSetDate("01/01/1900") And CLN__STD.NTSCDec(dttBolli.Rows(0).Item("tb_impboes1")) <> 0 Then
                    If dtDatDoc >= CLN__STD.NTSCDate(dttBolli.Rows(0).Item("tb_datfinimpboes")) Then
                        dttBolli.Rows(0).Item("tb_impboes") = CLN__STD.NTSCDec(dttBolli.Rows(0).Item("tb_impboes1"))
                    End If
                End If
            End If

            'se nella ditta non e' settato il flag "Bolli su operazioni esenti"
            If strTipoBolli <> "T" Then
                ' With this option, the nine header VAT slots (0 to 8) are checked against the
                ' eight exempt codes tb_codesb_1 to tb_codesb_8. The matching taxable amounts are
                ' summed and rounded at each step to the decimals of currency 0. The fixed amount
                ' applies only if the sum is strictly greater than tb_impftes.
                If oPar.bDeterminaBolliSuOperazEsenti Then
                    dSommaImpEsenti = 0
                    For X As Integer = 0 To 8
                        If oTestata.nCodiva(X) = CLN__STD.NTSCInt(dttBolli.Rows(0).Item("tb_codesb_1")) Or oTestata.nCodiva(X) = CLN__STD.NTSCInt(dttBolli.Rows(0).Item("tb_codesb_2")) Or oTestata.nCodiva(X) = CLN__STD.NTSCInt(dttBolli.Rows(0).Item("tb_codesb_3")) Or oTestata.nCodiva(X) = CLN__STD.NTSCInt(dttBolli.Rows(0).Item("tb_codesb_4")) Or oTestata.nCodiva(X) = CLN__STD.NTSCInt(dttBolli.Rows(0).Item("tb_codesb_5")) Or oTestata.nCodiva(X) = CLN__STD.NTSCInt(dttBolli.Rows(0).Item("tb_codesb_6")) Or oTestata.nCodiva(X) = CLN__STD.NTSCInt(dttBolli.Rows(0).Item("tb_codesb_7")) Or oTestata.nCodiva(X) = CLN__STD.NTSCInt(dttBolli.Rows(0).Item("tb_codesb_8")) Then
                            dSommaImpEsenti = CLN__STD.ArrDbl(dSommaImpEsenti + oTestata.dImponib(X), oCldComm.TrovaNdec(0))
                        End If
                    Next X
                    If dSommaImpEsenti > CLN__STD.NTSCDec(dttBolli.Rows(0).Item("tb_impftes")) Then
                        ' Assignment, not addition: the fixed amount replaces whatever dTotBolli
                        ' held, and the instalment amounts are then added on top of it.
                        dTotBolli = CLN__STD.NTSCDec(dttBolli.Rows(0).Item("tb_impboes"))
                    End If
                Else
                    ' Without the option, only the document-level code nCodese is compared with
                    ' the eight exempt codes. The threshold is then tested against the whole
                    ' document total rather than against an exempt subtotal.
                    If Me.nCodese <> 0 Then
                        If Me.nCodese = CLN__STD.NTSCInt(dttBolli.Rows(0).Item("tb_codesb_1")) Or Me.nCodese = CLN__STD.NTSCInt(dttBolli.Rows(0).Item("tb_codesb_2")) Or Me.nCodese = CLN__STD.NTSCInt(dttBolli.Rows(0).Item("tb_codesb_3")) Or Me.nCodese = CLN__STD.NTSCInt(dttBolli.Rows(0).Item("tb_codesb_4")) Or Me.nCodese = CLN__STD.NTSCInt(dttBolli.Rows(0).Item("tb_codesb_5")) Or Me.nCodese = CLN__STD.NTSCInt(dttBolli.Rows(0).Item("tb_codesb_6")) Or Me.nCodese = CLN__STD.NTSCInt(dttBolli.Rows(0).Item("tb_codesb_7")) Or Me.nCodese = CLN__STD.NTSCInt(dttBolli.Rows(0).Item("tb_codesb_8")) Then
                            If oTestata.dTotdoc > CLN__STD.NTSCDec(dttBolli.Rows(0).Item("tb_impftes")) Then
                                dTotBolli = CLN__STD.NTSCDec(dttBolli.Rows(0).Item("tb_impboes"))
                            End If
                        End If
                    End If
                End If
            End If

            ' The "E" setting skips only the per-instalment part, so any fixed amount already in
            ' dTotBolli is still returned.
            If bBolli Then
                'se in OPZIONE di saggiatura la variabile gestione bolli = "E" allora non calcolo i bolli
                If strTipoBolli <> "E" Then
                    oCldComm.ValCodiceDb(nCodpaga.ToString, strDitta, "TABPAGA", "N", "", dttPaga, "", "", "")

                    ' An unknown payment code contributes nothing further.
                    If dttPaga.Rows.Count = 0 Then
                        dttPaga.Clear()
                    Else
                        ' Only tb_tippaga = 1 produces instalments; every other payment type adds
                        ' nothing here.
                        If CLN__STD.NTSCInt(dttPaga.Rows(0).Item("tb_tippaga")) = 1 Then 'TIPO IMMEDIATO

                            oParamCalcScad.nCodpaga = nCodpaga
                            If Not bPagaEsenti Then
                                ' When tb_decpaga is 3 or 4, the instalment reference date is
                                ' dtDatapag; otherwise it is the document date.
                                If CLN__STD.NTSCInt(dttPaga.Rows(0).Item("tb_decpaga")) = 3 Or CLN__STD.NTSCInt(dttPaga.Rows(0).Item("tb_decpaga")) = 4 Then
                                    oParamCalcScad.strDatrif = dtDatapag.ToShortDateString

                                Else
                                    oParamCalcScad.strDatrif = dtDatDoc.ToShortDateString
                                End If
                            Else
                                oParamCalcScad.strDatrif = dtDatDoc.ToShortDateString
                            End If

                            'totale esigibile
                            'BUG 2132 - 
                            'per le esigibilitï¿½ differite pur valutando il documento genitore non ho il campo M.tot_omaggio
                            'valorizzato. Se nella prima nota gestisco il conto merci omaggio avrï¿½ d_omaggio per ogni riga
                            'del corpo relativa all'omaggio.
                            oParamCalcScad.dTotfat = CLN__STD.ArrDbl(oTestata.dTotdoc - oTestata.dTotomag, oCldComm.TrovaNdec(0))


                            ' If anything was paid or discounted, the base becomes total − gift −
                            ' paid − paid2 + change − discount. For example, 1000 − 0 − 300 − 0 +
                            ' 0 − 0 = 700.
                            If oTestata.dPagato <> 0 Or oTestata.dPagato2 <> 0 Or oTestata.dAbbuono <> 0 Then
                                oParamCalcScad.dTotfat = CLN__STD.ArrDbl(oTestata.dTotdoc - oTestata.dTotomag - oTestata.dPagato - oTestata.dPagato2 + oTestata.dResto - oTestata.dAbbuono, oCldComm.TrovaNdec(0))
                            End If

                            If (Me.strTipork = "K" Or Me.strTipork = "L" Or Me.strTipork = "J" Or Me.strTipork = "(") And Me.nCodntra <> 0 Then
                                oParamCalcScad.dTotfat = oParamCalcScad.dTotfat - oTestata.dTotIva
                            End If


                            ' Only an exactly zero base skips the instalment calculation; a
                            ' negative base still goes to CalcolaScad.
                            If oParamCalcScad.dTotfat = 0 Then
                            Else

                                oParamCalcScad.dTotfatval = oTestata.dTotdocv


                                If (Me.strTipork = "K" Or Me.strTipork = "L" Or Me.strTipork = "J" Or Me.strTipork = "(") And Me.nCodntra <> 0 Then
                                    oParamCalcScad.dTotfatval = oParamCalcScad.dTotfatval - oTestata.dTotIvav
                                End If


                                oParamCalcScad.dIva = CLN__STD.ArrDbl(oTestata.dTotIva, oCldComm.TrovaNdec(0))
                                oParamCalcScad.dIvaval = CLN__STD.ArrDbl(oTestata.dTotIvav, oCldComm.TrovaNdec(nValuta))
                                oParamCalcScad.dSpese = CLN__STD.ArrDbl(oTestata.dTotSpese, oCldComm.TrovaNdec(0))
                                oParamCalcScad.dSpeseval = CLN__STD.ArrDbl(oTestata.dTotSpesev, oCldComm.TrovaNdec(nValuta))

                                ' CalcolaScad returns the number of instalments, fills dImpsca
                                ' with the amount at each index, and fills nTiporata with the flag
                                ' at each index. dTotfat and the IVA and spese values set above
                                ' are its inputs.
                                nNumscad = CalcolaScad(strDitta, oParamCalcScad.nCodpaga, oParamCalcScad.strDatrif, oParamCalcScad.dTotfat, oParamCalcScad.dTotfatval, oParamCalcScad.dIva, oParamCalcScad.dIvaval, oParamCalcScad.dSpese, oParamCalcScad.dSpeseval, oParamCalcScad.strDatsca, oParamCalcScad.dImpsca, oParamCalcScad.dImpscaval, nTiporata, strErr, 0, 0)

                                ' A non-empty strErr after CalcolaScad carries an error message,
                                ' which becomes the exception.
                                If strErr <> "" Then
                                    Throw New NTSException(strErr)
                                End If

                                If nNumscad >= 1 Then
                                    For I As Integer = 1 To nNumscad
                                        ' Only instalments that CalcolaScad flags with 1 in
                                        ' nTiporata are taxed. Indexes run from 1 to nNumscad, and
                                        ' nTiporata holds up to 60 of them.
                                        If nTiporata(I) = 1 Then
                                            If nCodese = 0 Then
                                                ' With no exempt code on the document, each
                                                ' instalment is charged tb_botrita percent. For
                                                ' example, 1000 × 0.10 / 100 = 1.
                                                dImpscab = (oParamCalcScad.dImpsca(I) * CLN__STD.NTSCDec(dttBolli.Rows(0).Item("tb_botrita"))) / 100
                                            Else
                                                'inserito per calcolo bolli corretto bug 5726
                                                oCldComm.ValCodiceDb(nCodese.ToString, strDitta, "TABCIVA", "N", "", dttComIva, "", "", "")
                                                ' This reads row 0 of the VAT-code lookup directly.
                                                ' When tb_tipiva is 2, the rate tb_botrest is used
                                                ' in place of tb_botrita.
                                                If CLN__STD.NTSCInt(dttComIva.Rows(0).Item("tb_tipiva")) = 2 Then
                                                    dImpscab = (oParamCalcScad.dImpsca(I) * CLN__STD.NTSCDec(dttBolli.Rows(0).Item("tb_botrest"))) / 100
                                                Else
                                                    dImpscab = (oParamCalcScad.dImpsca(I) * CLN__STD.NTSCDec(dttBolli.Rows(0).Item("tb_botrita"))) / 100
                                                End If
                                                ' The table is cleared so that the next instalment's
                                                ' lookup fills it afresh.
                                                dttComIva.Clear()
                                            End If
                                            ' A zero step sets the rounded amount to 0, so the
                                            ' tb_minimo check below then decides the value alone.
                                            If CLN__STD.NTSCDec(dttBolli.Rows(0).Item("tb_arrot")) = 0 Then
                                                dBollo = 0
                                            Else
                                                dBollo = CLN__STD.NTSCInt((dImpscab + CLN__STD.NTSCDec(dttBolli.Rows(0).Item("tb_arrot")) - 0.01) / CLN__STD.NTSCDec(dttBolli.Rows(0).Item("tb_arrot")))
                                            End If

                                            'DECISO CON SCRIPT SQL DI MODIFICARE PREVENTIVAMENTE I DECIMALI DEI BOLLI!!!!!!!! 20/05/2004
                                            'questa funzione per approssimare i bolli all'importo piu' alto crea non pochi problemi quando c'ï¿½ imposta di bollo inferiore a 1
                                            'perchï¿½ l'approssimazione viene fatta su ï¿½ o 1!!!
                                            dBollo = dBollo * CLN__STD.NTSCDec(dttBolli.Rows(0).Item("tb_arrot"))
                                            ' Each instalment is raised to at least tb_minimo.
                                            ' This applies to each instalment separately, not to
                                            ' the total.
                                            If dBollo < CLN__STD.NTSCDec(dttBolli.Rows(0).Item("tb_minimo")) Then
                                                dBollo = CLN__STD.NTSCDec(dttBolli.Rows(0).Item("tb_minimo"))
                                            End If
                                            ' Each instalment's amount is rounded to the decimals
                                            ' of currency 0 before it is added to the total.
                                            dTotBolli = dTotBolli + (CLN__STD.ArrDbl(dBollo, oCldComm.TrovaNdec(0)))
                                        End If
                                    Next I
                                End If
                            End If
                        End If
                        dttPaga.Clear()
                    End If
                End If
            End If
            dttBolli.Clear()
            ' The tables are cleared here and again in Finally; clearing twice has no further
            ' effect.
            Return dTotBolli
        Catch Err As Exception
            '--Errore: Errore generico
            Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
        Finally
            ' These run on every exit path, including the early returns for the custom hook and
            ' for "N".
            dttBolli.Clear()
            dttPaga.Clear()
            dttComIva.Clear()
        End Try

    End Function
End Class
