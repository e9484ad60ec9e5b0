' Returns the name of the zoom lookup object for a field given as TABLE.FIELD. The input is
' upper-cased and compared exactly against fixed lists of field names, each list tied to one
' lookup name. A name not in any list is checked for three fragments, in a set order, and
' otherwise gets a generic lookup name. The method reads no instance state and changes nothing, so
' calls can come in any order. Any exception is passed to GestError and raised again as
' NTSException.
Imports System.Data.OleDb
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic

Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Imports SytaVan.CLNDataAccessLayer
Imports SytaVan.CLNStringQueryBuilder
Imports SytaVan.CLE__APP.NTSMsgBoxButtons
Imports SytaVan.CLESTAFAT
Imports SytaVan.NTSCalcManager

Imports SytaVan.CLELBMENU


Partial Public Class CLELBMENU
    Inherits CLE__BASN

#Region " Trova nome Oggetto Zoom Hlevel "

    ''' <summary>
    ''' Overridable, so a subclass can add fields or send them to other lookups. Every branch
    ''' returns a literal, so the result is never Nothing or empty. Input without a dot still works,
    ''' because only the exact lists rely on the TABLE.FIELD form.
    ''' </summary>
    Public Overridable Function TrovaNomeZoomHlvl(ByVal strCampo As String) As String
        ' A Nothing strCampo fails on the first ToUpper with a NullReferenceException. That
        ' exception goes to the Catch below and never reaches the generic fallback.
        Try
            ' Exact comparison of the whole upper-cased string first. Entries must be written in
            ' upper case as TABLE.FIELD with no spaces, or they will never match. Only a name not
            ' listed goes to the three substring tests, in their order.
            Select Case strCampo.ToUpper
                ' The names listed here go to the customer/supplier lookup (ZOOMANAGRAC)
                ' rather than the supplier-only one used for the CONTO fragment below.
                Case "ANAGRA.AN_CONTO", "BUDGET.BU_CONTO", "CODARFO.CAF_CONTO", "COMMESS.CO_CONTO", "DESTDIV.DD_CONTO", _
                     "KEYMAG.KM_CONTO", "KEYORD.KO_CONTO", "KEYPRB.KM_CONTO", "LISTINI.LC_CONTO", "LISTSEL.LSE_CONTO", _
                     "MOVIVA.MI_CONTO", "ORDLIST.OL_CONTO", "PERPROV.PER_CONTO", "PRIANA.PA_CONTO", "PRINOT.PN_CONTO", _
                     "PROBUDGET.PB_CONTO", "PROVVIG.PV_CONTO", "SCADEN.SC_CONTO", "SCONTI.SO_CONTO", "TESTMAG.TM_CONTO", _
                     "TESTORD.TD_CONTO", "TESTPRB.TM_CONTO", "ALLOLE.AO_CODICE", "MOVIVA.MI_CONTOCF", "PRINOT.PN_CONTOCF", _
                     "TESTMAG.TM_CONTO2", "TESTPRB.TM_CONTO2", "LEADS.LE_CONTO", "LEADS.LE_CODPARTN", "OPPORTUN.OP_CODPARTN", _
                     "OPPORTUN.OP_CONSEG", "TESTOFF.TD_CONTO", "TESTOFF.TD_CONTFATT"
                    ' Example: "anagra.an_conto" upper-cases to a listed name and returns
                    ' ZOOMANAGRAC. " ANAGRA.AN_CONTO" with a leading space misses the list because
                    ' nothing trims it, then contains CONTO and returns ZOOMANAGRAF.
                    Return ("ZOOMANAGRAC")
                Case "ARTICO.AR_FORN", "ARTICO.AR_FORN2", "TABCAGE.TB_CODFORN", "TABMAGA.TB_MAGCONTO"
                    ' ARTICO.AR_FORN, ARTICO.AR_FORN2 and TABCAGE.TB_CODFORN contain none of the
                    ' three fragments, so without this entry they would fall through to ZOOMHLVL.
                    ' TABMAGA.TB_MAGCONTO contains CONTO and would get ZOOMANAGRAF from the
                    ' fragment test anyway.
                    Return ("ZOOMANAGRAF")
                Case "ARTICO.AR_CODMARC"
                    Return ("ZOOMTABMARC")
                Case "ARTICO.AR_CODART", "ARTDEF.AD_CODART", "ARTDEFX.ADX_CODART", "ARTLIF.AL_CODART", _
                     "ARTPRO.AP_CODART", "ARTPROX.APX_CODART", "ARTVAL.AX_CODART", "BARCODE.BC_CODART", _
                     "BUDGETD.BUD_CODART", "CODARFO.CAF_CODART", "KEYMAG.KM_CODART", "KEYORD.KO_CODART", _
                     "KEYPRB.KM_CODART", "LISTINI.LC_CODART", "MOVMAG.MM_CODART", "MOVORD.MO_CODART", _
                     "MOVPRB.MM_CODART", "ORDLIST.OL_CODART", "PERPROV.PER_CODART", "PRIANA.PA_CODART", _
                     "PROBUDGETD.PBD_CODART", "SCONTI.SO_CODART", "ZZAGAD.ZZ_CODART", "ZZXAGAD.ZZX_CODART", _
                     "MOVOFF.MO_CODART"
                    ' Every name in this list contains CODART, so the fragment test further down
                    ' would give the same result. Removing an entry here changes nothing. An exact
                    ' entry for a CODART field is only needed to send it to a different lookup.
                    Return ("ZOOMARTICO")
                Case "TABBANC.TB_CONBANC", "TABCAUC.TB_CONTIVA", "TABCAUC.TB_CD_1", "TABCAUC.TB_CD_2", _
                     "TABCAUC.TB_CD_3", "TABCAUC.TB_CD_4", "TABCAUC.TB_CA_1", "TABCAUC.TB_CA_2", _
                     "TABCAUC.TB_CA_3", "TABCAUC.TB_CA_4", "TABPEAC.TB_ACONCAS", "TABPEAC.TB_ACONABAT", _
                     "TABPEAC.TB_ACONABPA", "TABPEAC.TB_ACONOMAG", "TABPEAC.TB_ACONRIBO", "TABPEAC.TB_ACONRIIN", _
                     "TABPEAC.TB_ACONRIAC", "TABPEAC.TB_ACONCAUZ", "TABPECG.TB_CONEFF", "TABPECG.TB_CONABAT", _
                     "TABPECG.TB_CONABPA", "TABPECG.TB_CONDCAT", "TABPECG.TB_CONDCPA", "TABPEVE.TB_CONCAS", _
                     "TABPEVE.TB_CONABAT", "TABPEVE.TB_CONABPA", "TABPEVE.TB_CONOMAG", "TABPEVE.TB_CONRIBO", _
                     "TABPEVE.TB_CONRIIN", "TABPEVE.TB_CONRIAC", "TABPEVE.TB_CONCAUZ", "ANAGRA.AN_CODESE", _
                     "ARTICO.AR_CODIVA", "MOVIVA.MI_CODIVA", "MOVMAG.MM_CODIVA", "MOVORD.MO_CODIVA", _
                     "MOVPRB.MM_CODIVA", "ORDLIST.OL_CODIVA", "PRINOT.PN_CODIVA", "TABENAS.TB_CODIVFT", _
                     "TABPRIV.TB_PCODIVA", "TESTMAG.TM_CODESE", "TESTMAG.TM_CODIVA_1", "TESTMAG.TM_CODIVA_2", _
                     "TESTMAG.TM_CODIVA_3", "TESTMAG.TM_CODIVA_4", "TESTMAG.TM_CODIVA_5", "TESTMAG.TM_CODIVA_6", _
                     "TESTMAG.TM_CODIVA_7", "TESTMAG.TM_CODIVA_8", "TESTORD.TD_CODESE", "TESTPRB.TM_CODESE", _
                     "TESTPRB.TM_CODIVA_1", "TESTPRB.TM_CODIVA_2", "TESTPRB.TM_CODIVA_3", "TESTPRB.TM_CODIVA_4", _
                     "TESTPRB.TM_CODIVA_5", "TESTPRB.TM_CODIVA_6", "TESTPRB.TM_CODIVA_7", "TESTPRB.TM_CODIVA_8", _
                     "TESTOFF.TD_CODESE"
                    ' Several names here, such as TABCAUC.TB_CONTIVA or TABPEVE.TB_CONCAS, contain
                    ' no CONTO fragment. Without their entries they would fall through to ZOOMHLVL
                    ' rather than to ZOOMANAGRAF.
                    Return ("ZOOMTABCIVA")
                ' Select Case takes the first Case that matches. These six names also appear in
                ' the list further down, but they always resolve here.
                Case "ANAGRA.AN_CODPAG", "PROVVIG.PV_CODPAGA", "SCADEN.SC_CODPAGA", "TESTMAG.TM_CODPAGA", _
                     "TESTORD.TD_CODPAGA", "TESTPRB.TM_CODPAGA"
                    Return ("ZOOMTABPAGA")
                Case "ANAGRA.AN_CODMAST", "PRIANA.PA_MASTRO", "TABANAZ.TB_MASCLI_1", "TABANAZ.TB_MASCLI_2", _
                     "TABANAZ.TB_MASCLI_3", "TABANAZ.TB_MASCLI_4", "TABANAZ.TB_MASCLI_5", "TABANAZ.TB_MASCLI_6", _
                     "TABANAZ.TB_MASCLI_7", "TABANAZ.TB_MASCLI_8", "TABANAZ.TB_MASCLI_9", "TABANAZ.TB_MASCLI_10", _
                     "TABANAZ.TB_MASFOR_1", "TABANAZ.TB_MASFOR_2", "TABANAZ.TB_MASFOR_3", "TABANAZ.TB_MASFOR_4", _
                     "TABANAZ.TB_MASFOR_5", "TABANAZ.TB_MASFOR_6", "TABANAZ.TB_MASFOR_7", "TABANAZ.TB_MASFOR_8", _
                     "TABANAZ.TB_MASFOR_9", "TABANAZ.TB_MASFOR_10"
                    ' The indexed TABANAZ fields are spelled out one by one because matching is
                    ' exact. For example, TABANAZ.TB_MASCLI_11 would match nothing here and,
                    ' having no fragment, would return ZOOMHLVL.
                    Return ("ZOOMTABMAST")
                ' Of this list, only TESTOFF.TD_CODPAGA reaches this branch; the other names are
                ' taken by the earlier Case. Changing the result here would affect that one field
                ' only.
                Case "ANAGRA.AN_CODPAG", "PROVVIG.PV_CODPAGA", "SCADEN.SC_CODPAGA", "TESTMAG.TM_CODPAGA", _
                     "TESTORD.TD_CODPAGA", "TESTPRB.TM_CODPAGA", "TESTOFF.TD_CODPAGA"
                    Return ("ZOOMTABPAGA")
                Case "ANAGRA.AN_PORTO", "TESTMAG.TM_PORTO", "TESTORD.TD_PORTO", "TESTPRB.TM_PORTO", "TESTOFF.TD_PORTO"
                    Return ("ZOOMTABPORT")
                Case "ANAGRA.AN_VALUTA", "ARTVAL.AX_CODVALU", "CAMBI.WX_CODVALU", "LISTINI.LC_CODVALU", _
                     "MOVIVA.MI_CODVALU", "ORDLIST.OL_CODVALU", "PRIANA.PA_CODVALU", "PRINOT.PN_CODVALU", _
                     "SCADEN.SC_CODVALU", "TESTMAG.TM_VALUTA", "TESTORD.TD_VALUTA", "TESTPRB.TM_VALUTA", "TESTOFF.TD_VALUTA"
                    Return ("ZOOMTABVALU")
                Case "ANAGRA.AN_VETT", "TESTMAG.TM_VETTOR", "TESTORD.TD_VETTOR", "TESTPRB.TM_VETTOR"
                    Return ("ZOOMTABVETT")
                Case "ANAGRA.AN_ZONA", "DESTDIV.DD_CODZONA", "LEADS.LE_ZONA"
                    Return ("ZOOMTABZONE")
                Case "KEYMAG.KM_MAGAZ", "KEYORD.KO_MAGAZ", "KEYPRB.KM_MAGAZ", "ARTPRO.AP_MAGAZ", "MOVMAG.MM_MAGAZ", _
                     "MOVMAG.MM_MAGAZ2", "MOVMAG.MM_MAGDISIMP", "MOVMAG.MM_MAGDISIMP2", "MOVORD.MO_MAGAZ", "MOVORD.MO_MAGAZ2", _
                     "MOVPRB.MM_MAGAZ", "MOVPRB.MM_MAGAZ2", "MOVPRB.MM_MAGDISIMP", "MOVPRB.MM_MAGDISIMP2", "ORDLIST.OL_MAGAZ", _
                     "ORDLIST.OL_MAGAZ2", "TABTPBF.TB_TMAGAZZ", "TABTPBF.TB_TMAGAZZ2", "TESTMAG.TM_MAGAZ", "TESTMAG.TM_MAGAZ2", _
                     "TESTORD.TD_MAGAZ", "TESTORD.TD_MAGAZ2", "TESTPRB.TM_MAGAZ", "ARTDEF.AD_MAGAZ", "TESTPRB.TM_MAGAZ2"
                    Return ("ZOOMTABMAGA")
                Case "ARTICO.AR_CODPDON"
                    Return ("ZOOMTABPDON")
                Case "MOVIVA.MI_CONTROP", "PRINOT.PN_CONTROP", "SCADEN.SC_CONTROP", "ARTICO.AR_CONTROA", _
                     "ARTICO.AR_CONTROP", "MOVMAG.MM_CONTROP", "MOVORD.MO_CONTROP", "MOVPRB.MM_CONTROP", _
                     "ORDLIST.OL_CONTROP", "TABCOPE.TB_OCODCONTR", "TABTPBF.TB_TCONTRO", "TESTMAG.TM_CONTROP", _
                     "TESTORD.TD_CONTROP", "TESTPRB.TM_CONTROP"
                    Return ("ZOOMTABCOVE")
                Case "ARTICO.AR_FAMPROD", "BUDGET.BU_CODCFAM", "BUDGETD.BUD_CODCFAM", "BUDGETDMEN.BUDM_CODCFAM", "BUDGETMEN.BUM_CODCFAM", _
                     "MOVMAG.MM_CODCFAM", "MOVORD.MO_CODCFAM", "MOVPRB.MM_CODCFAM", "ORDLIST.OL_CODCFAM", "PRIANA.PA_CODCFAM"
                    Return ("ZOOMTABCFAM")
                Case "ARTICO.AR_GRUPPO", "TABSGME.TB_CODGRUPM"
                    Return ("ZOOMTABGMER")
                Case "ARTICO.AR_SOTGRU"
                    Return ("ZOOMTABSGME")
                Case "BUDGET.BU_CODCENA", "BUDGETD.BUD_CODCENA", "BUDGETDMEN.BUDM_CODCENA", "BUDGETMEN.BUM_CODCENA", _
                     "MOVMAG.MM_CODCENA", "MOVORD.MO_CODCENA", "MOVPRB.MM_CODCENA", "ORDLIST.OL_CODCENA", "PRIANA.PA_CODCENA", _
                     "TABCOPE.TB_OCODCENA", "TABTPBF.TB_VCODCEN", "TESTMAG.TM_CODCENA", "TESTORD.TD_CODCENA", "TESTPRB.TM_CODCENA"
                    Return ("ZOOMTABCENA")
                Case "PRIANA.PA_CODLAVO", "PROBUDGETD.PBD_CODLAVO", "TABCOPE.TB_OCODLAVO", "BUDGETD.BUD_CODLAVO"
                    Return ("ZOOMTABLAVO")
                Case "CONDBAN.CB_CAUSALE", "PRINOT.PN_CAUSALE", "SCADEN.SC_CAUSALE"
                    Return ("ZOOMTABCAUC")
                Case "CONDBAN.CB_CODBANC", "SCADEN.SC_CODBANC", "TASSI.TX_CODBANC"
                    Return ("ZOOMTABBANC")
                Case "LISTINI.LC_CODTPRO", "PERPROV.PER_CODTPRO"
                    Return ("ZOOMTABTPRO")
                Case "MOVMAG.MM_CAUSALE", "MOVMAG.MM_CAUSALE2", "MOVPRB.MM_CAUSALE", "MOVPRB.MM_CAUSALE2", "TABTPBF.TB_TCAUMAG", _
                     "TABTPBF.TB_TCAUTRA", "TESTMAG.TM_CAUSALE", "TESTMAG.TM_CAUSTRA", "TESTORD.TD_CAMBIO", "TESTPRB.TM_CAUSALE", _
                     "TESTPRB.TM_CAUSTRA"
                    Return ("ZOOMTABCAUM")
                Case "PRIANA.PA_CODCOPE"
                    Return ("ZOOMTABCOPE")
                Case "TABCAGE.TB_CODTBEN"
                    Return ("ZOOMTABENAS")
                Case "TABMAST.TB_CLASMAST"
                    Return ("ZOOMTABCLAS")
                Case "TESTMAG.TM_CODASPE", "TESTORD.TD_CODASPE", "TESTPRB.TM_CODASPE"
                    Return ("ZOOMTABASPE")
                Case "TESTMAG.TM_CODNTRA", "TESTPRB.TM_CODNTRA"
                    Return ("ZOOMTABNTRA")
                Case "TESTMAG.TM_CODPORT", "TESTPRB.TM_CODPORT"
                    Return ("ZOOMTABMPOR")
                Case "TESTMAG.TM_CODRSTA", "TESTPRB.TM_CODRSTA"
                    Return ("ZOOMTABRSTA")
                Case "TESTMAG.TM_TIPOBF", "TESTORD.TD_TIPOBF", "TESTPRB.TM_TIPOBF", "TESTOFF.TD_TIPOBF"
                    Return ("ZOOMTABTPBF")
                Case "TESTOFF.TD_CODLEAD", "LEADS.LE_CODLEAD", "OPPORTUN.OP_CODLEAD", "CRACT.CA_CODLEAD"
                    Return ("ZOOMLEADS")
                Case "LEADS.LE_CLASCON"
                    Return ("ZOOMTABCSCL")
                Case "LEADS.LE_CATEG"
                    Return ("ZOOMTABCATE")
                Case "LEADS.LE_CODCPTR", "OPPORTUN.OP_CODCPTR"
                    Return ("ZOOMTABCPTR")
                Case "LEADS.LE_CODLING"
                    Return ("ZOOMTABLING")
                Case "LEADS.LE_CODPERV", "OPPORTUN.OP_CODPERV"
                    Return ("ZOOMTABPERV")
                Case "LEADS.LE_CODCANA"
                    Return ("ZOOMTABCANA")
                Case "LEADS.LE_STATO"
                    Return ("ZOOMTABSTAT")
                Case "OPPORTUN.OP_CODCAMP"
                    Return ("ZOOMTABCAMP")
                Case "OPPORTUN.OP_CODMSOS"
                    Return ("ZOOMTABMSOS")
                Case "OPPORTUN.OP_CODTOPP"
                    Return ("ZOOMTABTOPP")
                Case "CRACT.CA_CODTACO"
                    Return ("ZOOMTABTACO")
                Case "TESTOFF.TD_CODCFAM"
                    ' Listed on its own, apart from the family list above, yet it returns the same
                    ' ZOOMTABCFAM.
                    Return ("ZOOMTABCFAM")
                ' Any field not listed above is tried on its fragments, then falls back to the
                ' generic lookup. This includes an empty string.
                Case Else
                    ' Select Case True tests each Case expression from top to bottom and takes the
                    ' first that is True. The order of the three fragment tests therefore sets
                    ' which one wins when a name contains more than one.
                    Select Case True
                        ' Matches the fragment anywhere in the string, including the table part.
                        Case strCampo.ToUpper.IndexOf("CODART") > -1
                            ' Example: "ABC.AB_CODARTCONTO" contains both CODART and CONTO and
                            ' returns ZOOMARTICO, because CODART is tested first.
                            Return ("ZOOMARTICO")
                        Case strCampo.ToUpper.IndexOf("CONTO") > -1
                            ' Example: an unlisted "ABC.AB_CONTO" returns ZOOMANAGRAF, while a
                            ' listed name such as "SCADEN.SC_CONTO" returns ZOOMANAGRAC from the
                            ' exact list. A name containing both CONTO and AGEN also lands here,
                            ' since CONTO is tested before AGEN.
                            Return ("ZOOMANAGRAF")
                        Case strCampo.ToUpper.IndexOf("AGEN") > -1
                            ' Example: "ABC.AB_CODAGEN" contains neither CODART nor CONTO, so it
                            ' returns ZOOMTABCAGE.
                            Return ("ZOOMTABCAGE")
                        Case Else
                            ' Reached by any field with no exact entry and none of the three
                            ' fragments. A new field therefore needs an entry above to get a
                            ' specific lookup.
                            Return ("ZOOMHLVL")
                    End Select
            End Select
        Catch ex As Exception
            ' The caught exception, the current instance and oApp.InfoError are passed to
            ' GestError, and its result becomes the NTSException raised. Callers see NTSException
            ' rather than the original exception type.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function


#End Region 'Trova nome Oggetto Zoom Hlevel


End Class
