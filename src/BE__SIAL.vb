Imports Npgsql

''' <summary>
''' Entity degli alert, creata per nome con NTSIstanziaDll e usata per reflection da CLELBMENU:
''' genera gli alert per i destinatari configurati e passa il testo del pop-up al chiamante con RemoteEvent.
''' </summary>
Public Class BE__SIAL

    Public Event RemoteEvent(ByVal sender As Object, ByRef e As NTSEventArgs)

    ' riferimenti del menu, impostati dal chiamante dopo Init
    Public oMenu As Object = Nothing

    Private oApp As CLE__APP
    Private oCld As CLD__BASE

    Public Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbmenu As Object, ByVal strTabella As String,
                         ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
        Try
            oApp = App
            oCld = New CLD__BASE
            Return oCld.Init(App)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Per ogni messaggio della tabella ALERTS (CreaDynasetAlert) registra un alert in ALERTMSG per ciascun
    ''' destinatario degli alert configurati per ditta, programma ed evento (lIdAlert <> 0: solo quell'alert;
    ''' ta_tipoop 0 o uguale a nTipoOperazione). Senza destinatari non registra nulla. Torna True.
    ''' </summary>
    Public Function Verifica_Genera_Alert(ByVal nTipoOperazione As Integer, ByVal strCodditt As String, ByVal strProgramma As String,
                                          ByVal lIdEvento As Integer, ByVal lIdAlert As Integer, ByVal dttMsgOutParam As DataTable) As Boolean
        Try
            If dttMsgOutParam Is Nothing Then Return True
            Dim strSQL As String = "INSERT INTO alertmsg (codditt, am_idalert, am_utente, am_nomepc, am_programma, am_idevento, am_tipoop, am_datora, am_mitt, am_testo, am_codlead, am_conto) " &
                "SELECT a.codditt, a.ta_idalert, d.ad_utente, d.ad_nomepc, a.ta_programma, a.ta_idevento, $4, $6, $7, $8, $9, $10 " &
                "FROM tabalert a JOIN alertdest d ON d.codditt = a.codditt AND d.ad_idalert = a.ta_idalert " &
                "WHERE a.codditt = $1 AND UPPER(a.ta_programma) = UPPER($2) AND a.ta_idevento = $3 AND a.ta_tipoop IN (0, $4) AND ($5 = 0 OR a.ta_idalert = $5) " &
                "ORDER BY a.ta_idalert, d.ad_utente"
            Dim dtOra As Date = Now
            Using dbConn As NpgsqlConnection = oCld.ApriConnessione()
                Using dbTrans As NpgsqlTransaction = dbConn.BeginTransaction()
                    For Each dtrMsg As DataRow In dttMsgOutParam.Rows
                        If dtrMsg.RowState = DataRowState.Deleted Then Continue For
                        ' la ditta del messaggio, se indicata, altrimenti quella passata
                        Dim strDitta As String = NTSCStr(dtrMsg("codditt"))
                        If strDitta.Trim = "" Then strDitta = strCodditt
                        oCld.EseguiSQLSu(dbConn, strSQL, strDitta, NTSCStr(strProgramma), lIdEvento, CShort(nTipoOperazione), lIdAlert, dtOra,
                                         NTSCStr(oApp.User.Nome), NTSCStr(dtrMsg("strMsg")), NTSCStr(dtrMsg("strCodLead")), NTSCStr(dtrMsg("strConto")))
                    Next
                    dbTrans.Commit()
                End Using
            End Using
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Non c'e' una finestra: il testo dell'alert (descrizione, mittente, data e ora, testo) va al chiamante
    ''' con RemoteEvent, tipo "MSG_INFO". Torna True.
    ''' </summary>
    Public Function VisualizzaPopup(ByVal strNomePc As String, ByVal strCodditt As String, ByVal lIdAlert As Integer, ByVal strDataOra As String,
                                    ByVal strMitt As String, ByVal strDesAlert As String, ByVal strTesto As String) As Boolean
        Try
            Dim e As New NTSEventArgs("MSG_INFO", NTSCStr(strDesAlert) & " (" & NTSCStr(strMitt) & ", " & NTSCStr(strDataOra) & ")" & vbCrLf & NTSCStr(strTesto))
            RaiseEvent RemoteEvent(Me, e)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

End Class
