Imports Npgsql

''' <summary>
''' Strato dati di base su PostgreSQL: letture e scritture generiche, opzioni, numeratori, valute e IVA.
''' La connessione e' la variabile d'ambiente SYTAVAN_DB.
''' </summary>
Public Class CLD__BASE

    ''' <summary>
    ''' Used as the connection string unless Init finds the SYTAVAN_DB environment variable set to a
    ''' non-empty value.
    ''' </summary>
    Public Const CONNESSIONE_DEFAULT As String = "Host=localhost;Database=sytavan;Username=postgres;Password=postgres"

    ''' <summary>
    ''' Set by Init. Error handling reads its InfoError, the option lookups read its User, and the
    ''' decimal lookups read its NDecImporti, so Init must run before any of those methods.
    ''' </summary>
    Public oApp As CLE__APP
    Public strConnessione As String = CONNESSIONE_DEFAULT
    ' per tabella: colonne della chiave primaria (con il tipo) e tutte le colonne
    Private ReadOnly dicChiavi As New Dictionary(Of String, List(Of String()))
    ''' <summary>
    ''' Both caches, this one and dicChiavi above, are keyed by the lower-cased table name. They are
    ''' filled on first request and never refreshed, so schema changes made while this instance
    ''' lives are not seen.
    ''' </summary>
    Private ReadOnly dicColonne As New Dictionary(Of String, List(Of String))

    Public Overridable Function Init(ByRef App As CLE__APP) As Boolean
        oApp = App
        Dim strEnv As String = Environment.GetEnvironmentVariable("SYTAVAN_DB")
        ' An empty or missing variable keeps the current value, which is the default unless the
        ' public field was set earlier.
        If Not String.IsNullOrEmpty(strEnv) Then strConnessione = strEnv
        Return True
    End Function

#Region "Accesso ai dati"
    ' $1, $2... sono i parametri, nell'ordine
    Public Function ApriConnessione() As NpgsqlConnection
        ' Every helper below opens its own connection this way and disposes it before returning,
        ' except EseguiSQLSu, which uses the caller's.
        Dim dbConn As New NpgsqlConnection(strConnessione)
        dbConn.Open()
        Return dbConn
    End Function

    Private Shared Function CreaComando(ByVal dbConn As NpgsqlConnection, ByVal strSQL As String, ByVal oParam() As Object) As NpgsqlCommand
        Dim dbCmd As New NpgsqlCommand(strSQL, dbConn)
        ' Parameters are unnamed and positional, so element i of oParam binds to placeholder
        ' $(i+1). Nothing is sent as DBNull, i.e. SQL NULL, and each parameter's type is inferred
        ' from its .NET value.
        For Each oPar As Object In oParam
            dbCmd.Parameters.Add(New NpgsqlParameter With {.Value = If(oPar, DBNull.Value)})
        Next
        Return dbCmd
    End Function

    ' una nuova DataTable con le colonne anche senza righe
    Public Function LeggiTabella(ByVal strSQL As String, ByVal ParamArray oParam() As Object) As DataTable
        Dim dttOut As New DataTable
        Using dbConn As NpgsqlConnection = ApriConnessione()
            Using dbAda As New NpgsqlDataAdapter(CreaComando(dbConn, strSQL, oParam))
                ' Fill builds the columns from the result schema even when no row comes back;
                ' GetTableStructure depends on this with its WHERE false query.
                dbAda.Fill(dttOut)
            End Using
        End Using
        Return dttOut
    End Function

    Public Function EseguiSQL(ByVal strSQL As String, ByVal ParamArray oParam() As Object) As Integer
        Using dbConn As NpgsqlConnection = ApriConnessione()
            ' Returns the affected-row count. The connection closes on leaving Using, so each call
            ' commits on its own.
            Return CreaComando(dbConn, strSQL, oParam).ExecuteNonQuery()
        End Using
    End Function

    ' comando sulla connessione data: con una transazione aperta vi partecipa
    Public Function EseguiSQLSu(ByVal dbConn As NpgsqlConnection, ByVal strSQL As String, ByVal ParamArray oParam() As Object) As Integer
        ' The caller owns dbConn and must keep it open; nothing is opened or disposed here.
        Return CreaComando(dbConn, strSQL, oParam).ExecuteNonQuery()
    End Function

    ' i comandi, tutti con gli stessi parametri, in una sola transazione
    Public Sub EseguiInTransazione(ByVal arSQL() As String, ByVal ParamArray oParam() As Object)
        Using dbConn As NpgsqlConnection = ApriConnessione()
            ' If any statement throws, Commit is never reached and disposing the transaction
            ' discards the earlier statements, so either all of them apply or none does.
            Using dbTrans As NpgsqlTransaction = dbConn.BeginTransaction()
                For Each strSQL As String In arSQL
                    ' Each statement receives the whole oParam array, so $1, $2... mean the same
                    ' values in every statement.
                    EseguiSQLSu(dbConn, strSQL, oParam)
                Next
                dbTrans.Commit()
            End Using
        End Using
    End Sub

    ' primo valore della prima riga, Nothing se non ci sono righe
    Public Function LeggiValore(ByVal strSQL As String, ByVal ParamArray oParam() As Object) As Object
        Using dbConn As NpgsqlConnection = ApriConnessione()
            ' ExecuteScalar gives Nothing when there are no rows but DBNull when the first value
            ' is NULL, so a NULL column is not Nothing for the callers' checks.
            Return CreaComando(dbConn, strSQL, oParam).ExecuteScalar()
        End Using
    End Function

    ' chiave primaria della tabella (nome, tipo), nell'ordine in cui e' dichiarata
    Public Function ChiaviTabella(ByVal strTabella As String) As List(Of String())
        ' Lower-casing matches how PostgreSQL folds unquoted identifiers and makes the cache key
        ' case-insensitive.
        strTabella = strTabella.ToLower
        If Not dicChiavi.ContainsKey(strTabella) Then
            ' $1::regclass resolves the name through the search path. Ordering by array_position
            ' over indkey returns the columns in the key's declared order, e.g. codditt before
            ' tb_cod for a key (codditt, tb_cod). format_type yields the declared type text that
            ' ValCodiceDb later uses as a cast.
            Dim dttChiavi As DataTable = LeggiTabella("SELECT a.attname, format_type(a.atttypid, a.atttypmod) FROM pg_index i " &
                "JOIN pg_attribute a ON a.attrelid = i.indrelid AND a.attnum = ANY(i.indkey) " &
                "WHERE i.indrelid = $1::regclass AND i.indisprimary ORDER BY array_position(i.indkey, a.attnum)", strTabella)
            ' Each entry is {name, type text}. A table without a primary key caches an empty list.
            dicChiavi(strTabella) = dttChiavi.Rows.Cast(Of DataRow).Select(Function(r) New String() {NTSCStr(r(0)), NTSCStr(r(1))}).ToList
        End If
        Return dicChiavi(strTabella)
    End Function

    Public Function ColonneTabella(ByVal strTabella As String) As List(Of String)
        strTabella = strTabella.ToLower
        If Not dicColonne.ContainsKey(strTabella) Then
            ' Only the public schema is searched. An unknown table caches an empty list rather
            ' than raising an error.
            Dim dttCol As DataTable = LeggiTabella("SELECT column_name FROM information_schema.columns WHERE table_schema = 'public' AND table_name = $1 ORDER BY ordinal_position", strTabella)
            dicColonne(strTabella) = dttCol.Rows.Cast(Of DataRow).Select(Function(r) NTSCStr(r(0))).ToList
        End If
        Return dicColonne(strTabella)
    End Function
#End Region

#Region "Decodifica codici"
    ''' <summary>
    ''' Cerca un codice nella tabella: la prima colonna della chiave primaria (oltre a codditt) e' il codice,
    ''' le altre strPar1..3; strDescr e' la prima colonna fuori chiave. dttOut e' sempre una tabella nuova.
    ''' </summary>
    Public Overridable Function ValCodiceDb(ByVal strCodice As String, ByVal strDitta As String, ByVal strTabella As String, ByVal strTipo As String, Optional ByRef strDescr As String = "", Optional ByRef dttOut As DataTable = Nothing, Optional ByVal strPar1 As String = "", Optional ByVal strPar2 As String = "", Optional ByVal strPar3 As String = "") As Boolean
        Try
            Dim lstChiavi As List(Of String()) = ChiaviTabella(strTabella)
            Dim lstColonne As List(Of String) = ColonneTabella(strTabella)
            Dim lstWhere As New List(Of String)
            Dim lstParam As New List(Of Object)
            Dim arValori() As String = {strCodice, strPar1, strPar2, strPar3}
            ' Key columns other than codditt, in key order, map positionally onto strCodice,
            ' strPar1, strPar2, strPar3.
            Dim lstCodici As List(Of String()) = lstChiavi.Where(Function(c) c(0) <> "codditt").ToList
            ' A key made only of codditt: the code itself is matched against codditt and strDitta
            ' is not used.
            If lstCodici.Count = 0 Then
                ' il codice e' la ditta stessa
                lstParam.Add(NTSCStr(strCodice))
                lstWhere.Add("codditt = $1")
            Else
                ' The company filter is added only when the table has the column and a company was
                ' given. It then takes $1, shifting the numbers of the code placeholders by one.
                If lstColonne.Contains("codditt") AndAlso NTSCStr(strDitta) <> "" Then
                    lstParam.Add(strDitta)
                    lstWhere.Add("codditt = $" & lstParam.Count)
                End If
                ' At most four code columns are filtered; any further key columns stay
                ' unconstrained, so several rows can match.
                For i As Integer = 0 To Math.Min(lstCodici.Count, arValori.Length) - 1
                    Dim strValore As String = NTSCStr(arValori(i))
                    ' Empty strPar values leave their key column free, but the code at index 0 is
                    ' always bound, even when empty.
                    If i > 0 AndAlso strValore = "" Then Continue For
                    ' For numeric codes the value goes through NTSCDec and is written in invariant
                    ' culture, so the separator is a point whatever the locale.
                    If i = 0 AndAlso strTipo = "N" Then strValore = NTSCDec(strValore).ToString(CultureInfo.InvariantCulture)
                    lstParam.Add(strValore)
                    ' Values are sent as text and cast to the column's declared type, e.g. company
                    ' X and code "5" on key (codditt, tb_cod integer) give "codditt = $1 AND
                    ' tb_cod = $2::integer".
                    lstWhere.Add(lstCodici(i)(0) & " = $" & lstParam.Count & "::" & lstCodici(i)(1))
                Next
            End If
            ' lstWhere always holds at least one condition here, since both branches above add
            ' one.
            dttOut = LeggiTabella("SELECT * FROM " & strTabella.ToLower & " WHERE " & String.Join(" AND ", lstWhere), lstParam.ToArray)
            dttOut.TableName = strTabella.ToUpper
            strDescr = ""
            ' On no match strDescr is empty and dttOut is still an empty table with the table's
            ' columns.
            If dttOut.Rows.Count = 0 Then Return False
            ' The description column is the first in ordinal order that is neither codditt nor
            ' part of the primary key; only the first row's value is read.
            Dim strColDescr As String = lstColonne.FirstOrDefault(Function(c) c <> "codditt" AndAlso Not lstChiavi.Any(Function(k) k(0) = c))
            If strColDescr IsNot Nothing Then strDescr = NTSCStr(dttOut.Rows(0)(strColDescr))
            Return True
        Catch ex As Exception
            ' Any failure, including a bad table name or cast, surfaces as an NTSException built
            ' from GestError.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Opzioni"
    ' opzione generale (ditta vuota); se manca torna il default
    Public Overridable Function GetSettingBus(ByVal strProgramma As String, ByVal strSezione As String, ByVal strSottosez As String, ByVal strChiave As String, ByVal strDefault As String, ByVal strDescr As String, ByVal strDefault2 As String) As String
        ' General options are stored under the empty company code.
        Return GetSettingBusDitt("", strProgramma, strSezione, strSottosez, strChiave, strDefault, strDescr, strDefault2)
    End Function

    Public Overridable Function GetSettingBusDitt(ByVal strDitta As String, ByVal strProgramma As String, ByVal strSezione As String, ByVal strSottosez As String, ByVal strChiave As String, ByVal strDefault As String, ByVal strDescr As String, ByVal strDefault2 As String) As String
        Try
            ' la sezione OPZIONIUT e' dell'operatore corrente
            Dim oValore As Object = LeggiValore("SELECT im_valore FROM impostazioni WHERE codditt = $1 AND im_programma = $2 AND im_sezione = $3 AND im_sottosez = $4 AND im_chiave = $5 AND im_utente = $6",
                                                NTSCStr(strDitta), strProgramma, strSezione, strSottosez, strChiave, If(strSezione = "OPZIONIUT", NTSCStr(oApp.User.Nome), ""))
            ' Only a missing row yields strDefault; a stored NULL goes through NTSCStr instead.
            If oValore Is Nothing Then Return strDefault
            Return NTSCStr(oValore)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Valute e IVA"
    ' decimali degli importi nella valuta (0 = valuta di conto)
    Public Overridable Function TrovaNdec(ByVal nValuta As Integer) As Integer
        ' An unknown currency falls back to the application-wide amount decimals.
        Dim oNdec As Object = LeggiValore("SELECT tb_ndec FROM tabvalu WHERE tb_codvalu = $1", nValuta)
        If oNdec Is Nothing Then Return oApp.NDecImporti
        Return NTSCInt(oNdec)
    End Function

    ' decimali dei prezzi unitari nella valuta
    Public Overridable Function TrovaNdecSuPrzUn(ByVal nValuta As Integer) As Integer
        ' The fallback is the same amount setting used by TrovaNdec, not a separate unit-price
        ' setting.
        Dim oNdec As Object = LeggiValore("SELECT tb_ndecpu FROM tabvalu WHERE tb_codvalu = $1", nValuta)
        If oNdec Is Nothing Then Return oApp.NDecImporti
        Return NTSCInt(oNdec)
    End Function

    ' cambio in vigore alla data (unita' di valuta per una unita' di valuta di conto), 0 se manca
    Public Function TrovaCambio(ByVal nValuta As Integer, ByVal dtData As Date) As Decimal
        ' Takes the most recent rate dated on or before dtData, e.g. with rates on day 1 and day
        ' 15, a request for day 10 gets day 1's rate.
        Return NTSCDec(LeggiValore("SELECT wx_cambio FROM cambi WHERE wx_codvalu = $1 AND wx_datcamb <= $2 ORDER BY wx_datcamb DESC LIMIT 1", nValuta, dtData))
    End Function

    ' da valuta estera a valuta di conto
    Public Overridable Function ConvImpValuta(ByVal strDitta As String, ByVal bPrzun As Boolean, ByVal dImporto As Decimal, ByVal nValuta As Integer, ByVal dtData As Date, ByVal dCambio As Decimal, ByRef bErr As Boolean) As Decimal
        Try
            bErr = False
            ' Currency 0 is the accounting currency, so the amount is returned as given, without
            ' rounding.
            If nValuta = 0 Then Return dImporto
            ' A rate passed in wins; only a zero rate triggers the lookup.
            If dCambio = 0 Then dCambio = TrovaCambio(nValuta, dtData)
            ' Without a rate, bErr is set and 0 is returned instead of dividing by zero.
            If dCambio = 0 Then
                bErr = True
                Return 0
            End If
            ' Divides because the rate is foreign units per accounting unit, e.g. 110 at rate 1.1
            ' gives 100. Rounding uses the accounting currency's decimals, or its unit-price
            ' decimals when bPrzun is set.
            Return ArrDbl(dImporto / dCambio, If(bPrzun, TrovaNdecSuPrzUn(0), TrovaNdec(0)))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' da valuta di conto a valuta estera; dCambio, se 0, torna quello in vigore
    Public Overridable Function ConvImpEur(ByVal bPrzun As Boolean, ByVal dImporto As Decimal, ByVal nValuta As Integer, ByVal dtData As Date, ByRef dCambio As Decimal, Optional ByVal bCancel As Boolean = False) As Decimal
        Try
            If nValuta = 0 Then Return dImporto
            ' dCambio is ByRef, so the caller gets back the rate that was actually used.
            If dCambio = 0 Then dCambio = TrovaCambio(nValuta, dtData)
            ' Multiplies, e.g. 100 at rate 1.1 gives 110, rounded with the target currency's
            ' decimals.
            Return ArrDbl(dImporto * dCambio, If(bPrzun, TrovaNdecSuPrzUn(nValuta), TrovaNdec(nValuta)))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' imposta sull'imponibile, con l'aliquota del codice IVA
    Public Overridable Function CalcolaIva(ByVal dImponibile As Decimal, ByVal nCodiva As Integer, ByVal nDec As Integer) As Decimal
        Try
            ' The rate is a percentage, e.g. 200 with rate 22 gives 44 before rounding to nDec
            ' places.
            Dim dAliq As Decimal = NTSCDec(LeggiValore("SELECT tb_aliq FROM tabciva WHERE tb_codciva = $1", nCodiva))
            Return ArrDbl(dImponibile * dAliq / 100D, nDec)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Numeratori"
    ' prossimo numero del contatore (non ancora registrato)
    Public Overridable Function LegNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer, ByVal bBlocca As Boolean) As Integer
        Try
            ' Nothing is written, so the result is only a proposal, e.g. 1 when the counter row
            ' does not exist. Two callers can get the same number; AggNuma settles that when
            ' recording.
            Return NTSCInt(LeggiValore("SELECT COALESCE(MAX(tb_numero), 0) + 1 FROM tabnuma WHERE codditt = $1 AND tb_numtipo = $2 AND tb_numserie = $3 AND tb_numanno = $4",
                                       strDitta, strTipo, NTSCStr(strSerie), nAnno))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' registra il numero: se gia' usato da altri, il successivo libero. Torna il numero registrato
    Public Overridable Function AggNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer, ByVal lNumero As Integer, ByVal bBlocca As Boolean, ByVal bAggiorna As Boolean, ByRef strErr As String, ByVal oTrans As Object) As Integer
        Try
            strErr = ""
            ' An upsert on the four-column key, which needs a unique constraint on those columns.
            ' A new counter stores lNumero; an existing one becomes the larger of stored+1 and
            ' lNumero, e.g. stored 41 with request 40 gives 42, with request 50 gives 50.
            ' RETURNING gives the value actually stored.
            Return NTSCInt(LeggiValore("INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numanno, tb_numero) VALUES ($1, $2, $3, $4, $5) " &
                                       "ON CONFLICT (codditt, tb_numtipo, tb_numserie, tb_numanno) DO UPDATE SET tb_numero = GREATEST(tabnuma.tb_numero + 1, EXCLUDED.tb_numero) RETURNING tb_numero",
                                       strDitta, strTipo, NTSCStr(strSerie), nAnno, lNumero))
        Catch ex As Exception
            ' Errors are not thrown here: callers must check strErr or a zero result.
            strErr = GestError(ex, Me, "", oApp.InfoError, "", False)
            Return 0
        End Try
    End Function
#End Region

#Region "Tabelle semplici"
    ' struttura vuota della tabella, dentro un DataSet e con il suo nome
    Public Overridable Function GetTableStructure(ByVal strTabella As String, ByVal bVuota As Boolean, ByRef dttOut As DataTable, Optional ByVal oTrans As Object = Nothing) As Boolean
        Try
            Dim ds As New DataSet
            ' WHERE false returns no rows, but the columns and their types are still built.
            dttOut = LeggiTabella("SELECT * FROM " & strTabella.ToLower & " WHERE false")
            dttOut.TableName = strTabella
            ' A DataTable can belong to only one DataSet, so dttOut cannot then be added to
            ' another DataSet as is.
            ds.Tables.Add(dttOut)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' valori di default delle colonne presi dal database
    Public Overridable Sub SetTableDefaultValueFromDB(ByVal strTabella As String, ByVal ds As DataSet)
        Try
            ' ds must already hold a table named strTabella, e.g. from GetTableStructure.
            Dim dtt As DataTable = ds.Tables(strTabella)
            Dim dttDef As DataTable = LeggiTabella("SELECT column_name, column_default FROM information_schema.columns WHERE table_schema = 'public' AND table_name = $1 AND column_default IS NOT NULL", strTabella.ToLower)
            For Each dtrDef As DataRow In dttDef.Rows
                Dim dtcCol As DataColumn = dtt.Columns(NTSCStr(dtrDef(0)))
                If dtcCol Is Nothing Then Continue For
                Dim strDef As String = NTSCStr(dtrDef(1))
                ' Strips the cast PostgreSQL appends, e.g. "'ABC'::character varying" becomes
                ' "'ABC'". The quote step then gives ABC, with doubled quotes turned back into
                ' one.
                If strDef.Contains("::") Then strDef = strDef.Substring(0, strDef.LastIndexOf("::"))
                If strDef.StartsWith("'") Then
                    strDef = strDef.Substring(1, strDef.Length - 2).Replace("''", "'")
                ElseIf strDef.StartsWith("(") Then
                    ' Parenthesised defaults such as "(0)" become "0"; every leading and trailing
                    ' parenthesis is removed.
                    strDef = strDef.Trim("("c, ")"c)
                End If
                If dtcCol.DataType Is GetType(Date) Then
                    ' Defaults mentioning now or current become the time of this call, not the
                    ' time a row is later added.
                    dtcCol.DefaultValue = If(strDef.ToLower.Contains("now") OrElse strDef.ToLower.Contains("current"), Now, NTSCDate(strDef))
                ElseIf dtcCol.DataType Is GetType(String) Then
                    dtcCol.DefaultValue = strDef
                Else
                    ' Other types take the text parsed as an invariant-culture decimal, e.g.
                    ' "1.5", then converted to the column's type.
                    dtcCol.DefaultValue = Convert.ChangeType(Decimal.Parse(strDef, CultureInfo.InvariantCulture), dtcCol.DataType)
                End If
            Next
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Sub

    ' righe della ditta, in un DataSet (creato se manca) con una tabella del nome dato
    Public Overridable Function LeggiTabellaSemplice(ByVal strDitta As String, ByVal strTabella As String, ByRef ds As DataSet) As Boolean
        Try
            If ds Is Nothing Then ds = New DataSet
            ' Any previous table of that name is removed, so reloading replaces it instead of
            ' failing on a duplicate name.
            If ds.Tables.Contains(strTabella) Then ds.Tables.Remove(strTabella)
            Dim dtt As DataTable
            ' Tables without a codditt column are read whole, ignoring strDitta.
            If ColonneTabella(strTabella).Contains("codditt") Then
                dtt = LeggiTabella("SELECT * FROM " & strTabella.ToLower & " WHERE codditt = $1", strDitta)
            Else
                dtt = LeggiTabella("SELECT * FROM " & strTabella.ToLower)
            End If
            ' The caller's casing is kept so ds.Tables(strTabella) finds it.
            dtt.TableName = strTabella
            ds.Tables.Add(dtt)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' inserisce o aggiorna (per chiave primaria) le righe nuove o modificate; le colonne estranee alla tabella sono ignorate
    Public Overridable Function ScriviTabellaSemplice(ByVal strDitta As String, ByVal strTabella As String, ByVal dtt As DataTable, ByVal strPar1 As String, ByVal strPar2 As String, ByVal strPar3 As String) As Boolean
        Try
            ' Only columns present both in the table and in dtt, in the table's ordinal order, are
            ' written; this order fixes the $n numbering.
            Dim lstColonne As List(Of String) = ColonneTabella(strTabella).Where(Function(c) dtt.Columns.Contains(c)).ToList
            Dim lstChiavi As List(Of String) = ChiaviTabella(strTabella).Select(Function(k) k(0)).ToList
            Dim strSQL As String = "INSERT INTO " & strTabella.ToLower & " (" & String.Join(", ", lstColonne) & ") VALUES (" &
                String.Join(", ", lstColonne.Select(Function(c, i) "$" & (i + 1))) & ")"
            Dim lstAgg As List(Of String) = lstColonne.Where(Function(c) Not lstChiavi.Contains(c)).ToList
            ' With a primary key, a duplicate key updates the non-key columns from EXCLUDED, e.g.
            ' ON CONFLICT (codditt, tb_cod) DO UPDATE SET tb_des = EXCLUDED.tb_des. If only key
            ' columns are written, it does nothing. Without a key, every row is a plain insert.
            If lstChiavi.Count > 0 Then
                strSQL &= " ON CONFLICT (" & String.Join(", ", lstChiavi) & ") DO " &
                    If(lstAgg.Count = 0, "NOTHING", "UPDATE SET " & String.Join(", ", lstAgg.Select(Function(c) c & " = EXCLUDED." & c)))
            End If
            For Each dtrRiga As DataRow In dtt.Rows
                ' Deleted rows are skipped, so deletions never reach the database; only added or
                ' modified rows are written.
                If dtrRiga.RowState = DataRowState.Deleted OrElse dtrRiga.RowState = DataRowState.Unchanged Then Continue For
                ' Each row runs on its own connection and commits on its own, so a failure partway
                ' leaves the earlier rows written.
                EseguiSQL(strSQL, lstColonne.Select(Function(c) dtrRiga(c)).ToArray)
            Next
            ' Reached only if every row succeeded. It then makes all rows Unchanged and drops
            ' deleted ones from dtt.
            dtt.AcceptChanges()
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Tabella parametri (nome, valore, tipo)"
    ' aggiunge il parametro o ne sovrascrive il valore
    Public Overridable Sub CreaRigadttPar(ByRef dttPar As DataTable, ByVal strNome As String, ByVal strValore As String, ByVal strTipo As String)
        ' The table is built on first use with three string columns.
        If dttPar Is Nothing Then dttPar = New DataTable("PAR")
        If dttPar.Columns.Count = 0 Then
            dttPar.Columns.Add("nome", GetType(String))
            dttPar.Columns.Add("valore", GetType(String))
            dttPar.Columns.Add("tipo", GetType(String))
        End If
        ' Lookup is by DataTable.Select on the name. Rows are added only when absent, so each name
        ' occurs at most once.
        Dim dtrPar() As DataRow = dttPar.Select("nome = " & CStrSQL(strNome))
        If dtrPar.Length > 0 Then
            dtrPar(0)("valore") = strValore
            dtrPar(0)("tipo") = strTipo
        Else
            dttPar.Rows.Add(strNome, strValore, strTipo)
        End If
    End Sub

    Public Overridable Function LeggidttPar(ByVal dttPar As DataTable, ByVal strNome As String) As String
        ' A missing name gives an empty string, the same as a stored empty value;
        ' ControllaPresenzadttPar tells them apart.
        If Not ControllaPresenzadttPar(dttPar, strNome) Then Return ""
        Return NTSCStr(dttPar.Select("nome = " & CStrSQL(strNome))(0)("valore"))
    End Function

    Public Overridable Function ControllaPresenzadttPar(ByVal dttPar As DataTable, ByVal strNome As String) As Boolean
        ' A missing or not yet built table counts as absent rather than raising an error.
        If dttPar Is Nothing OrElse Not dttPar.Columns.Contains("nome") Then Return False
        Return dttPar.Select("nome = " & CStrSQL(strNome)).Length > 0
    End Function
#End Region

End Class
