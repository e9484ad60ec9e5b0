' Computes a document's transport charge from the tariff row for a company, carrier and port code.
' CalcSpeTrasp reads that row and uses two flag columns to pick how the main amount is computed,
' from either the goods total or the gross weight. A third flag picks how a second amount is
' computed from the document total. It then adds the two amounts and rounds the sum. The band
' helpers share one pattern: start from a fixed amount, add the value of the first band whose
' positive upper bound covers the input, use band 9 above bound 8, then raise the result to a
' minimum. Every method rewraps any error as NTSException through GestError.
Option Strict Off
Option Explicit On
Imports SytaVan.CLN__STD

Partial Public Class CLELBMENU
    Inherits CLE__BASN

    Public Overridable Function CalcSpeTrasp(ByVal strDitta As String, ByVal lConto As Integer, ByVal nCodivaspe As Integer, ByVal nCodvett As Integer, ByVal strCodport As String, ByVal dPesolordo As Decimal, ByVal dTotdoc As Decimal, ByVal dTotmerce As Decimal) As Decimal
        Dim dImponibilerif As Decimal
        Dim dImportosped As Decimal
        Dim dtbTmp As DataTable
        Try
            dImportosped = 0
            dImponibilerif = 0
            CalcSpeTrasp = 0
            ' With no carrier or a blank port code there is no tariff key, so the charge is 0
            ' without reading anything.
            If nCodvett = 0 Or strCodport.Trim = "" Then
                CalcSpeTrasp = 0
                Exit Function
            End If
            ' Only the first returned row is used below, even if the lookup yields several.
            dtbTmp = oCldComm.LeggiSpeTrasp(strDitta, nCodvett, strCodport)
            If dtbTmp.Rows.Count = 0 Then
                dtbTmp.Clear()
                CalcSpeTrasp = 0
                Exit Function
            End If
            ' A zero first bound on the main bands makes the whole charge 0, including the fixed
            ' amounts and the second component from the cs columns.
            If NTSCDec(dtbTmp.Rows(0).Item("st_base1")) = 0 Then
                dtbTmp.Clear()
                CalcSpeTrasp = 0
                Exit Function
            End If
            ' The four checks below are exclusive. st_addclie "V" uses the goods total and "P"
            ' uses the gross weight. st_percval "V" adds fixed band values and "P" uses
            ' percentages. Any other flag pair leaves the main amount at 0.
            If dtbTmp.Rows(0).Item("st_addclie").ToString = "V" And dtbTmp.Rows(0).Item("st_percval").ToString = "V" Then
                dImportosped = ValoreValori(dtbTmp.Rows(0), dTotmerce)
            End If
            If dtbTmp.Rows(0).Item("st_addclie").ToString = "V" And dtbTmp.Rows(0).Item("st_percval").ToString = "P" Then
                dImportosped = ValorePercentuali(dtbTmp.Rows(0), dTotmerce)
            End If
            If dtbTmp.Rows(0).Item("st_addclie").ToString = "P" And dtbTmp.Rows(0).Item("st_percval").ToString = "V" Then
                dImportosped = PesoValori(dtbTmp.Rows(0), dPesolordo)
            End If
            If dtbTmp.Rows(0).Item("st_addclie").ToString = "P" And dtbTmp.Rows(0).Item("st_percval").ToString = "P" Then
                dImportosped = PesoPercentuali(dtbTmp.Rows(0), dPesolordo, dTotmerce)
            End If
            ' The second component always uses the document total and the cs columns. "V" adds
            ' fixed band values, "P" adds a percentage, and any other flag leaves it at 0.
            If dtbTmp.Rows(0).Item("st_percvalcs").ToString = "V" Then
                dImponibilerif = Valori(dtbTmp.Rows(0), dTotdoc)
            End If
            If dtbTmp.Rows(0).Item("st_percvalcs").ToString = "P" Then
                dImponibilerif = Percentuali(dtbTmp.Rows(0), dTotdoc)
            End If
            dtbTmp.Clear()
            ' For example, a main amount of 10 and a second amount of 5.5 give 15.5, rounded to
            ' oApp.NDecImporti decimals.
            CalcSpeTrasp = ArrDbl(dImportosped + dImponibilerif, oApp.NDecImporti)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Bands are tested in order 1 to 8, so bounds work as ascending upper limits. A band whose
    ''' bound is 0 or less is skipped, but later bands are still tried. Example: st_fisso 2, base1
    ''' 100/val1 5, base2 500/val2 8, goods total 250 gives 2 + 8 = 10. With st_minimo 12, the
    ''' result is 12.
    ''' </summary>
    Public Overridable Function ValoreValori(ByVal snaTmp As DataRow, ByVal dTotmerce As Decimal) As Decimal
        Dim dImp As Decimal
        Try
            dImp = NTSCDec(snaTmp("st_fisso"))
            If NTSCDec(snaTmp("st_base1")) > 0 And dTotmerce <= NTSCDec(snaTmp("st_base1")) Then
                dImp += NTSCDec(snaTmp("st_val1"))
            ElseIf NTSCDec(snaTmp("st_base2")) > 0 And dTotmerce <= NTSCDec(snaTmp("st_base2")) Then
                dImp += NTSCDec(snaTmp("st_val2"))
            ElseIf NTSCDec(snaTmp("st_base3")) > 0 And dTotmerce <= NTSCDec(snaTmp("st_base3")) Then
                dImp += NTSCDec(snaTmp("st_val3"))
            ElseIf NTSCDec(snaTmp("st_base4")) > 0 And dTotmerce <= NTSCDec(snaTmp("st_base4")) Then
                dImp += NTSCDec(snaTmp("st_val4"))
            ElseIf NTSCDec(snaTmp("st_base5")) > 0 And dTotmerce <= NTSCDec(snaTmp("st_base5")) Then
                dImp += NTSCDec(snaTmp("st_val5"))
            ElseIf NTSCDec(snaTmp("st_base6")) > 0 And dTotmerce <= NTSCDec(snaTmp("st_base6")) Then
                dImp += NTSCDec(snaTmp("st_val6"))
            ElseIf NTSCDec(snaTmp("st_base7")) > 0 And dTotmerce <= NTSCDec(snaTmp("st_base7")) Then
                dImp += NTSCDec(snaTmp("st_val7"))
            ElseIf NTSCDec(snaTmp("st_base8")) > 0 And dTotmerce <= NTSCDec(snaTmp("st_base8")) Then
                dImp += NTSCDec(snaTmp("st_val8"))
            ElseIf NTSCDec(snaTmp("st_base8")) > 0 And dTotmerce > NTSCDec(snaTmp("st_base8")) Then
                dImp += NTSCDec(snaTmp("st_val9"))
            Else
            End If
            ' The minimum is checked after the fixed amount and band value are added, so it sets a
            ' lower limit on the combined figure.
            If dImp < NTSCDec(snaTmp("st_minimo")) Then dImp = NTSCDec(snaTmp("st_minimo"))
            Return dImp
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Same band lookup as ValoreValori, but on the cs columns, and it is compared against the
    ''' document total. For example, basecs1 200/valcs1 4 with total 150 and st_fissocs 1 gives 5,
    ''' unless st_minimocs is higher.
    ''' </summary>
    Public Overridable Function Valori(ByVal snaTmp As DataRow, ByVal dTotdoc As Decimal) As Decimal
        Dim dImp As Decimal
        Try
            dImp = NTSCDec(snaTmp("st_fissocs"))
            If NTSCDec(snaTmp("st_basecs1")) > 0 And dTotdoc <= NTSCDec(snaTmp("st_basecs1")) Then
                dImp += NTSCDec(snaTmp("st_valcs1"))
            ElseIf NTSCDec(snaTmp("st_basecs2")) > 0 And dTotdoc <= NTSCDec(snaTmp("st_basecs2")) Then
                dImp += NTSCDec(snaTmp("st_valcs2"))
            ElseIf NTSCDec(snaTmp("st_basecs3")) > 0 And dTotdoc <= NTSCDec(snaTmp("st_basecs3")) Then
                dImp += NTSCDec(snaTmp("st_valcs3"))
            ElseIf NTSCDec(snaTmp("st_basecs4")) > 0 And dTotdoc <= NTSCDec(snaTmp("st_basecs4")) Then
                dImp += NTSCDec(snaTmp("st_valcs4"))
            ElseIf NTSCDec(snaTmp("st_basecs5")) > 0 And dTotdoc <= NTSCDec(snaTmp("st_basecs5")) Then
                dImp += NTSCDec(snaTmp("st_valcs5"))
            ElseIf NTSCDec(snaTmp("st_basecs6")) > 0 And dTotdoc <= NTSCDec(snaTmp("st_basecs6")) Then
                dImp += NTSCDec(snaTmp("st_valcs6"))
            ElseIf NTSCDec(snaTmp("st_basecs7")) > 0 And dTotdoc <= NTSCDec(snaTmp("st_basecs7")) Then
                dImp += NTSCDec(snaTmp("st_valcs7"))
            ElseIf NTSCDec(snaTmp("st_basecs8")) > 0 And dTotdoc <= NTSCDec(snaTmp("st_basecs8")) Then
                dImp += NTSCDec(snaTmp("st_valcs8"))
            ElseIf NTSCDec(snaTmp("st_basecs8")) > 0 And dTotdoc > NTSCDec(snaTmp("st_basecs8")) Then
                dImp += NTSCDec(snaTmp("st_valcs9"))
            Else
            End If
            If dImp < NTSCDec(snaTmp("st_minimocs")) Then dImp = NTSCDec(snaTmp("st_minimocs"))
            Return dImp
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Identical to ValoreValori except that the bounds are compared with the gross weight. The
    ''' same st_base and st_val columns therefore act as weight limits in this mode.
    ''' </summary>
    Public Overridable Function PesoValori(ByVal snaTmp As DataRow, ByVal dPesolordo As Decimal) As Decimal
        Dim dImp As Decimal
        Try
            dImp = NTSCDec(snaTmp("st_fisso"))
            If NTSCDec(snaTmp("st_base1")) > 0 And dPesolordo <= NTSCDec(snaTmp("st_base1")) Then
                dImp += NTSCDec(snaTmp("st_val1"))
            ElseIf NTSCDec(snaTmp("st_base2")) > 0 And dPesolordo <= NTSCDec(snaTmp("st_base2")) Then
                dImp += NTSCDec(snaTmp("st_val2"))
            ElseIf NTSCDec(snaTmp("st_base3")) > 0 And dPesolordo <= NTSCDec(snaTmp("st_base3")) Then
                dImp += NTSCDec(snaTmp("st_val3"))
            ElseIf NTSCDec(snaTmp("st_base4")) > 0 And dPesolordo <= NTSCDec(snaTmp("st_base4")) Then
                dImp += NTSCDec(snaTmp("st_val4"))
            ElseIf NTSCDec(snaTmp("st_base5")) > 0 And dPesolordo <= NTSCDec(snaTmp("st_base5")) Then
                dImp += NTSCDec(snaTmp("st_val5"))
            ElseIf NTSCDec(snaTmp("st_base6")) > 0 And dPesolordo <= NTSCDec(snaTmp("st_base6")) Then
                dImp += NTSCDec(snaTmp("st_val6"))
            ElseIf NTSCDec(snaTmp("st_base7")) > 0 And dPesolordo <= NTSCDec(snaTmp("st_base7")) Then
                dImp += NTSCDec(snaTmp("st_val7"))
            ElseIf NTSCDec(snaTmp("st_base8")) > 0 And dPesolordo <= NTSCDec(snaTmp("st_base8")) Then
                dImp += NTSCDec(snaTmp("st_val8"))
            ElseIf NTSCDec(snaTmp("st_base8")) > 0 And dPesolordo > NTSCDec(snaTmp("st_base8")) Then
                dImp += NTSCDec(snaTmp("st_val9"))
            Else
            End If
            If dImp < NTSCDec(snaTmp("st_minimo")) Then dImp = NTSCDec(snaTmp("st_minimo"))
            Return dImp
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Each band value is a percentage of the whole document total, not only of the part inside the
    ''' band. Example: st_fissocs 1, basecs1 1000, valcs1 2, total 800 gives 1 + 800 × 0.02 = 17.
    ''' </summary>
    Public Overridable Function Percentuali(ByVal snaTmp As DataRow, ByVal dTotdoc As Decimal) As Decimal
        Dim dImp As Decimal
        Try
            dImp = NTSCDec(snaTmp("st_fissocs"))
            If NTSCDec(snaTmp("st_basecs1")) > 0 And dTotdoc <= NTSCDec(snaTmp("st_basecs1")) Then
                dImp += (dTotdoc * (NTSCDec(snaTmp("st_valcs1")) / 100))
            ElseIf NTSCDec(snaTmp("st_basecs2")) > 0 And dTotdoc <= NTSCDec(snaTmp("st_basecs2")) Then
                dImp += (dTotdoc * (NTSCDec(snaTmp("st_valcs2")) / 100))
            ElseIf NTSCDec(snaTmp("st_basecs3")) > 0 And dTotdoc <= NTSCDec(snaTmp("st_basecs3")) Then
                dImp += (dTotdoc * (NTSCDec(snaTmp("st_valcs3")) / 100))
            ElseIf NTSCDec(snaTmp("st_basecs4")) > 0 And dTotdoc <= NTSCDec(snaTmp("st_basecs4")) Then
                dImp += (dTotdoc * (NTSCDec(snaTmp("st_valcs4")) / 100))
            ElseIf NTSCDec(snaTmp("st_basecs5")) > 0 And dTotdoc <= NTSCDec(snaTmp("st_basecs5")) Then
                dImp += (dTotdoc * (NTSCDec(snaTmp("st_valcs5")) / 100))
            ElseIf NTSCDec(snaTmp("st_basecs6")) > 0 And dTotdoc <= NTSCDec(snaTmp("st_basecs6")) Then
                dImp += (dTotdoc * (NTSCDec(snaTmp("st_valcs6")) / 100))
            ElseIf NTSCDec(snaTmp("st_basecs7")) > 0 And dTotdoc <= NTSCDec(snaTmp("st_basecs7")) Then
                dImp += (dTotdoc * (NTSCDec(snaTmp("st_valcs7")) / 100))
            ElseIf NTSCDec(snaTmp("st_basecs8")) > 0 And dTotdoc <= NTSCDec(snaTmp("st_basecs8")) Then
                dImp += (dTotdoc * (NTSCDec(snaTmp("st_valcs8")) / 100))
            ElseIf NTSCDec(snaTmp("st_basecs8")) > 0 And dTotdoc > NTSCDec(snaTmp("st_basecs8")) Then
                ' Above bound 8, the percentage in valcs9 applies to the full total. If basecs8 is
                ' not positive, nothing is added for totals beyond the earlier bounds.
                dImp += (dTotdoc * (NTSCDec(snaTmp("st_valcs9")) / 100))
            Else
            End If

            ' As in the fixed-value version, the minimum applies to fixed amount plus percentage
            ' together.
            If dImp < NTSCDec(snaTmp("st_minimocs")) Then dImp = NTSCDec(snaTmp("st_minimocs"))
            Return dImp
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

End Class
