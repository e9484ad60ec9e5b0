''' <summary>
''' Strato dati di CLELBMENU: prelievo lotti, blocchi di accesso, negozi disconnessi, barcode EAN14,
''' contatti e organizzazioni del CRM, trasferimento della configurazione posta.
''' </summary>
Partial Public Class CLDLBMENU

#Region "Lotti"
    ''' <summary>
    ''' Lotti dell'articolo con esistenza positiva nel magazzino (0 = tutti) per la fase data,
    ''' con le date di scadenza e di carico: il chiamante scarta quelli non validi alla data documento.
    ''' Ordinati per scadenza, poi per data di carico. False se non ce n'e' nessuno.
    ''' </summary>
    Public Overridable Function ScaricaLottox_CercaLotti(ByVal strDitta As String, ByVal strCodart As String, ByVal lFase As Integer, ByVal strTipscarlotx As String, ByVal strDatdoc As String, ByVal nCodmaga As Integer, ByRef dttOut As DataTable) As Boolean
        Try
            dttOut = LeggiTabella("SELECT l.alo_lotto, l.alo_lottox, l.alo_dtscad, l.alo_dtcarbus, SUM(p.lp_esist) AS lp_esist " &
                "FROM analotti l JOIN lotpro p ON p.codditt = l.codditt AND p.lp_codart = l.alo_codart AND p.lp_lotto = l.alo_lotto " &
                "WHERE l.codditt = $1 AND l.alo_codart = $2 AND p.lp_fase = $3 AND ($4 = 0 OR p.lp_magaz = $4) " &
                "GROUP BY l.alo_lotto, l.alo_lottox, l.alo_dtscad, l.alo_dtcarbus HAVING SUM(p.lp_esist) > 0 " &
                "ORDER BY l.alo_dtscad, l.alo_dtcarbus, l.alo_lotto",
                strDitta, strCodart, lFase, nCodmaga)
            Return dttOut.Rows.Count > 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Blocchi di accesso"
    ''' <summary>
    ''' Regole di accesso dell'utente corrente per il tipo documento (e quelle valide per tutti i tipi, '0').
    ''' </summary>
    Public Overridable Function AccconfGetBlocchi(ByVal strDitta As String, ByVal strTipork As String, ByRef dttOut As DataTable, Optional ByVal oTrans As Object = Nothing) As Boolean
        Try
            dttOut = LeggiTabella("SELECT ac_opnome, ac_ruolo, ac_tipork, ac_serie, ac_tipobf, ac_magaz, ac_mmcausale, ac_cgcausale, " &
                "ac_ins, ac_vis, ac_mod, ac_canc FROM accconf " &
                "WHERE codditt = $1 AND ac_opnome = $2 AND (ac_tipork = $3 OR ac_tipork = '0') ORDER BY ac_progr",
                strDitta, NTSCStr(oApp.User.Nome), NTSCStr(strTipork))
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Negozi disconnessi"
    ''' <summary>
    ''' Il negozio si puo' trattare da questa installazione: sul negozio ("C") e' il negozio stesso
    ''' di REOFFLINE; sul server ("S") e' un negozio che non lavora disconnesso (senza serie riservate).
    ''' </summary>
    Public Overridable Function GPVCheckNegozioDisconnesso(ByVal strDitta As String, ByVal lNegozio As Integer, ByVal strTipoInst As String) As Boolean
        Try
            Select Case strTipoInst
                Case "C"
                    Return NTSCInt(LeggiValore("SELECT ro_codstab FROM reoffline WHERE codditt = $1", strDitta)) = lNegozio
                Case "S"
                    Return LeggiValore("SELECT 1 FROM reoffser WHERE codditt = $1 AND rs_codstab = $2 LIMIT 1", strDitta, lNegozio) Is Nothing
                Case Else
                    Return True
            End Select
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' la serie e' riservata al negozio
    Public Overridable Function GPVSerieAmmessaNegozio(ByVal strDitta As String, ByVal strSerie As String, ByVal lNegozio As Integer) As Boolean
        Try
            Return LeggiValore("SELECT 1 FROM reoffser WHERE codditt = $1 AND rs_serie = $2 AND rs_codstab = $3",
                               strDitta, NTSCStr(strSerie), lNegozio) IsNot Nothing
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' sul server vanno le serie non riservate ad alcun negozio
    Public Overridable Function GPVSerieAmmessaServer(ByVal strDitta As String, ByVal strSerie As String) As Boolean
        Try
            Return LeggiValore("SELECT 1 FROM reoffser WHERE codditt = $1 AND rs_serie = $2 LIMIT 1",
                               strDitta, NTSCStr(strSerie)) Is Nothing
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Barcode"
    ''' <summary>
    ''' Barcode il cui codice risponde al modello (con i caratteri jolly %), in un DataSet nuovo con la tabella BARCODE.
    ''' </summary>
    Public Overridable Function TrovaBarcodeEAN14(ByVal strDitta As String, ByVal strModello As String, ByRef dsOut As DataSet) As Boolean
        Try
            Dim dttBarcode As DataTable = LeggiTabella("SELECT bc_code, bc_codart, bc_fase, bc_tipo, bc_quant, bc_unmis, bc_tagl FROM barcode " &
                "WHERE codditt = $1 AND bc_code LIKE $2 ORDER BY bc_code", strDitta, NTSCStr(strModello))
            dttBarcode.TableName = "BARCODE"
            dsOut = New DataSet
            dsOut.Tables.Add(dttBarcode)
            Return dttBarcode.Rows.Count > 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Contatti e organizzazioni"
    ' campi comuni a contatto (co_) e organizzazione (og_), nell'ordine di contatti
    Private Shared ReadOnly arCampiContatto() As String = {"descont", "descont2", "titolo", "indir", "cap", "citta", "prov", "stato",
        "datnasc", "codstco", "referente", "coperat", "fbuser", "twitteruser", "skypeuser", "telefpers", "faxpers", "emailpers", "cellpers"}

    ' valore del campo dell'organizzazione, nel tipo della colonna del contatto
    Private Shared Function ValoreCampoContatto(ByVal dtrOrganig As DataRow, ByVal strCampo As String) As Object
        Dim oValore As Object = dtrOrganig("og_" & strCampo)
        Select Case strCampo
            Case "datnasc"
                If oValore Is Nothing OrElse IsDBNull(oValore) OrElse NTSCStr(oValore).Trim = "" Then Return DBNull.Value
                Return NTSCDate(oValore)
            Case "codstco", "referente"
                Return NTSCInt(oValore)
            Case Else
                Return NTSCStr(oValore)
        End Select
    End Function

    Public Overridable Function VerificaPresenzaContatti() As Boolean
        Try
            Return LeggiValore("SELECT 1 FROM contatti LIMIT 1") IsNot Nothing
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Overridable Function VerificaPresenzaOrganizzazioni() As Boolean
        Try
            Return LeggiValore("SELECT 1 FROM organig LIMIT 1") IsNot Nothing
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' toglie il collegamento al contatto da tutte le organizzazioni
    Public Overridable Function AzzeraContattiSuOrganizzazioni() As Boolean
        Try
            EseguiSQL("UPDATE organig SET og_contatto = 0")
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' tutte le organizzazioni di tutte le ditte
    Public Overridable Function CaricaOrganizzazioni(ByRef dttOut As DataTable) As Boolean
        Try
            dttOut = LeggiTabella("SELECT * FROM organig ORDER BY codditt, og_progr")
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' contatti con lo stesso nome e cognome (senza spazi ai lati, maiuscole e minuscole uguali)
    Public Overridable Function CercaContattiPerNomeCognomeEsatto(ByVal strNome As String, ByVal strCognome As String, ByRef dttOut As DataTable) As Boolean
        Try
            dttOut = LeggiTabella("SELECT * FROM contatti WHERE upper(trim(co_descont)) = upper(trim($1)) AND upper(trim(co_descont2)) = upper(trim($2)) ORDER BY co_contatto",
                                  NTSCStr(strNome), NTSCStr(strCognome))
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Contatti il cui nome e cognome contengono quelli dati, anche scambiati tra loro.
    ''' Nome e cognome entrambi vuoti non trovano nulla.
    ''' </summary>
    Public Overridable Function CercaContattiPerNomeCognome(ByVal strNome As String, ByVal strCognome As String, ByRef dttOut As DataTable) As Boolean
        Try
            dttOut = LeggiTabella("SELECT * FROM contatti WHERE ($1 <> '' OR $2 <> '') AND (" &
                "(co_descont ILIKE '%' || $1 || '%' AND co_descont2 ILIKE '%' || $2 || '%') OR " &
                "(co_descont ILIKE '%' || $2 || '%' AND co_descont2 ILIKE '%' || $1 || '%')) ORDER BY co_contatto",
                NTSCStr(strNome).Trim, NTSCStr(strCognome).Trim)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' collega l'organizzazione (codditt, og_progr) al contatto co_contatto
    Public Overridable Function CollegaOrganizzazioneAContatto(ByVal dtrOrganig As DataRow, ByVal dtrContatto As DataRow) As Boolean
        Try
            EseguiSQL("UPDATE organig SET og_contatto = $1 WHERE codditt = $2 AND og_progr = $3",
                      NTSCInt(dtrContatto("co_contatto")), NTSCStr(dtrOrganig("codditt")), NTSCInt(dtrOrganig("og_progr")))
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Nuovo contatto con i dati dell'organizzazione, che viene collegata a esso. Torna il codice del contatto.
    ''' </summary>
    Public Overridable Function CreaNuovoContatto(ByVal dtrOrganig As DataRow) As Integer
        Try
            Dim lstParam As New List(Of Object)
            For Each strCampo As String In arCampiContatto
                lstParam.Add(ValoreCampoContatto(dtrOrganig, strCampo))
            Next
            lstParam.Add(NTSCStr(dtrOrganig("codditt")))
            lstParam.Add(NTSCInt(dtrOrganig("og_progr")))
            Dim nParDitta As Integer = arCampiContatto.Length + 1
            Dim strSQL As String = "WITH nuovo AS (INSERT INTO contatti (" & String.Join(", ", arCampiContatto.Select(Function(c) "co_" & c)) & ") VALUES (" &
                String.Join(", ", arCampiContatto.Select(Function(c, i) "$" & (i + 1))) & ") RETURNING co_contatto), " &
                "agg AS (UPDATE organig SET og_contatto = (SELECT co_contatto FROM nuovo) WHERE codditt = $" & nParDitta & " AND og_progr = $" & (nParDitta + 1) & ") " &
                "SELECT co_contatto FROM nuovo"
            Return NTSCInt(LeggiValore(strSQL, lstParam.ToArray))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' riporta sul contatto collegato i dati dell'organizzazione; False se non ha un contatto
    Public Overridable Function AggiornaContattoDaOrganizzazione(ByVal strDitta As String, ByVal lOrganig As Integer) As Boolean
        Try
            Dim strSQL As String = "UPDATE contatti c SET " & String.Join(", ", arCampiContatto.Select(Function(s) "co_" & s & " = o.og_" & s)) &
                " FROM organig o WHERE o.codditt = $1 AND o.og_progr = $2 AND c.co_contatto = o.og_contatto"
            Return EseguiSQL(strSQL, strDitta, lOrganig) > 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' organizzazioni (di tutte le ditte) collegate al contatto
    Public Overridable Function RitornaOrganizzazioniCollegateAContatto(ByVal lContatto As Integer, ByRef dttOut As DataTable) As Boolean
        Try
            dttOut = LeggiTabella("SELECT * FROM organig WHERE og_contatto = $1 ORDER BY codditt, og_progr", lContatto)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' l'organizzazione della ditta con il progressivo dato; False se non c'e'
    Public Overridable Function RitornaOrganizzazioneDaProgressivo(ByVal strDitta As String, ByVal lOrganig As Integer, ByRef dttOut As DataTable) As Boolean
        Try
            dttOut = LeggiTabella("SELECT * FROM organig WHERE codditt = $1 AND og_progr = $2", strDitta, lOrganig)
            Return dttOut.Rows.Count > 0
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Configurazione posta"
    ' trasferimento gia' fatto: la tabella della configurazione posta non e' vuota
    Public Overridable Function VerificaDatiTrasferiti() As Boolean
        Try
            Return LeggiValore("SELECT 1 FROM confposta LIMIT 1") IsNot Nothing
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' organizzazioni degli operatori, con le colonne della configurazione posta
    Public Overridable Function RitornaConfigurazioniPostaOrganig() As DataTable
        Try
            Return LeggiTabella("SELECT codditt, og_progr, og_coperat, og_authsecure, og_configu, og_exchuseru, og_pwdmailu FROM organig " &
                                "WHERE trim(og_coperat) <> '' ORDER BY codditt, og_progr")
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' configurazione posta dell'operatore nella ditta (sostituisce quella gia' presente)
    Public Overridable Function AggiungiConfigurazioneEmailDaOrganig(ByVal dtrConfig As DataRow) As Boolean
        Try
            EseguiSQL("INSERT INTO confposta (codditt, cp_coperat, cp_authsecure, cp_configu, cp_exchuseru, cp_pwdmailu) VALUES ($1, $2, $3, $4, $5, $6) " &
                      "ON CONFLICT (codditt, cp_coperat) DO UPDATE SET cp_authsecure = EXCLUDED.cp_authsecure, cp_configu = EXCLUDED.cp_configu, " &
                      "cp_exchuseru = EXCLUDED.cp_exchuseru, cp_pwdmailu = EXCLUDED.cp_pwdmailu",
                      NTSCStr(dtrConfig("codditt")), NTSCStr(dtrConfig("og_coperat")).Trim, NTSCStr(dtrConfig("og_authsecure")),
                      NTSCStr(dtrConfig("og_configu")), NTSCStr(dtrConfig("og_exchuseru")), NTSCStr(dtrConfig("og_pwdmailu")))
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' svuota le colonne della configurazione posta su tutte le organizzazioni
    Public Overridable Function SvuotaConfigurazionePostaSuOrganig() As Boolean
        Try
            EseguiSQL("UPDATE organig SET og_authsecure = '', og_configu = '', og_exchuseru = '', og_pwdmailu = ''")
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' cancella le opzioni della posta (BSXXWMAI AUTH, LOG, PWD e BSEMGMAI AUTHSECURE) di tutte le ditte
    Public Overridable Function CancellaOpzioniRegistroConfigurazionePosta() As Boolean
        Try
            EseguiSQL("DELETE FROM impostazioni WHERE im_sezione = $1 AND im_sottosez = $2 AND " &
                      "((im_programma = $3 AND im_chiave IN ($4, $5, $6)) OR (im_programma = $7 AND im_chiave = $8))",
                      "OPZIONIUT", ".", "BSXXWMAI", "AUTH", "LOG", "PWD", "BSEMGMAI", "AUTHSECURE")
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

End Class
