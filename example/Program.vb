' The caller's part, as a screen of the application does it: Italian culture, the application object
' for a company, the entity and its Init, then the totals of a small delivery note (CalcolaDoc).
' Needs the rows of example/seed.sql in the database of SYTAVAN_DB (see README, "Example").
Module Program

    ''' <summary>
    ''' Company code used both to build the application object and as the first argument of
    ''' CalcolaDoc.
    ''' </summary>
    Private Const DITTA As String = "DEMO"

    ''' <summary>
    ''' The returned Integer is the process exit code: 0 after the totals are printed, 1 when
    ''' CalcolaDoc returns False.
    ''' </summary>
    Function Main() As Integer
        Dim oCultura As New CultureInfo("it-IT")
        ' The Default properties cover threads started later, while the Current ones below change
        ' the thread already running, so the N2 formats print with Italian separators.
        CultureInfo.DefaultThreadCurrentCulture = oCultura
        CultureInfo.DefaultThreadCurrentUICulture = oCultura
        CultureInfo.CurrentCulture = oCultura
        CultureInfo.CurrentUICulture = oCultura

        Dim oApp As New CLE__APP(DITTA)
        Dim oMenu As New CLELBMENU
        ' The lambda matches the event's signature, ByRef included, and writes each message raised
        ' through RemoteEvent to the console.
        AddHandler oMenu.RemoteEvent, Sub(sender As Object, ByRef e As NTSEventArgs) Console.WriteLine("Messaggio: " & e.Message)
        oMenu.Init(oApp, Nothing, Nothing, "", False, "", "")

        ' Header of an issued delivery note: payment code 1 (cash, from seed.sql), no header discounts.
        Dim dttTestata As New DataTable("TESTMAG")
        For Each strCol As String In {"scorpo", "flspinc", "flboll", "porto", "tipork"}
            dttTestata.Columns.Add("et_" & strCol, GetType(String)).DefaultValue = "N"
        Next
        ' Names are separated by single spaces; a doubled space would yield an empty item and a
        ' column named only "et_".
        For Each strCol As String In ("scont1 scont2 scopag valuta cambio conto vettor codpaga codntra codese pagato pagato2 resto pagatov " &
                                      "abbuono abbuonov speacc speaccv speimb speimbv speinc speincv totcoll peso pesonetto").Split(" "c)
            dttTestata.Columns.Add("et_" & strCol, GetType(Decimal)).DefaultValue = 0D
        Next
        dttTestata.Columns.Add("et_datdoc", GetType(Date)).DefaultValue = Date.Today
        dttTestata.Columns.Add("et_datapag", GetType(Date)).DefaultValue = Date.Today
        Dim dtrTestata As DataRow = dttTestata.NewRow
        dtrTestata!et_tipork = "B"
        dtrTestata!et_porto = ""
        ' et_codpaga is a Decimal column, so the payment code is assigned as 1D.
        dtrTestata!et_codpaga = 1D
        dttTestata.Rows.Add(dtrTestata)

        ' Lines: 2 x 50,00 at VAT code 22; 4 x 12,50 at VAT code 10 with a 10% line discount.
        Dim dttCorpo As New DataTable("MOVMAG")
        For Each strCol As String In "quant prezzo prezvalc preziva scont1 scont2 scont3 scont4 scont5 scont6 scontp scontv colli vprovv vprovv2".Split(" "c)
            dttCorpo.Columns.Add("ec_" & strCol, GetType(Decimal)).DefaultValue = 0D
        Next
        dttCorpo.Columns.Add("ec_perqta", GetType(Decimal)).DefaultValue = 1D
        For Each strCol As String In {"codiva", "controp", "acnum"}
            dttCorpo.Columns.Add("ec_" & strCol, GetType(Integer)).DefaultValue = 0
        Next
        For Each strCol As String In {"stasino", "umprz", "codart", "flkit"}
            dttCorpo.Columns.Add("ec_" & strCol, GetType(String)).DefaultValue = ""
        Next
        ' Each array holds article, quantity, price, first discount and VAT code, read by position
        ' on the next lines; the VAT code is an Integer to match the ec_codiva column.
        For Each oRiga As Object() In {New Object() {"A001", 2D, 50D, 0D, 22}, New Object() {"B002", 4D, 12.5D, 10D, 10}}
            Dim dtrRiga As DataRow = dttCorpo.NewRow
            dtrRiga!ec_codart = oRiga(0) : dtrRiga!ec_quant = oRiga(1) : dtrRiga!ec_prezzo = oRiga(2) : dtrRiga!ec_scont1 = oRiga(3)
            dtrRiga!ec_codiva = oRiga(4) : dtrRiga!ec_controp = 4001 : dtrRiga!ec_stasino = "S" : dtrRiga!ec_umprz = "N"
            dttCorpo.Rows.Add(dtrRiga)
        Next

        Dim oPar As New CLELBMENU.Parametri With {.strNomProg = "BSVEBOLL", .bNew = True, .bDocEmesso = True,
                                                  .nPeveIvaInc = 22, .strCalcolaSpeseTrasp = "", .bIncassoTotalePagContanti = True}
        Dim oTestata As New CLELBMENU.OutTestata
        ' One output element per row of dttCorpo: the print loop indexes oCorpo by row, so a third
        ' row without a third element would throw IndexOutOfRangeException.
        Dim oCorpo() As CLELBMENU.OutCorpo = {New CLELBMENU.OutCorpo, New CLELBMENU.OutCorpo}
        Dim dttTestataC As DataTable = Nothing
        Dim strErr As String = ""

        If Not oMenu.CalcolaDoc(DITTA, oPar, dtrTestata, dttTestataC, dttCorpo, oTestata, oCorpo, strErr) Then
            Console.WriteLine("Calcolo non riuscito")
            Return 1
        End If

        For i As Integer = 0 To dttCorpo.Rows.Count - 1
            ' Article code left-aligned in six characters, value right-aligned in ten with two
            ' decimals.
            Console.WriteLine("Riga {0} {1,-6} {2,10:N2}", i + 1, dttCorpo.Rows(i)!ec_codart, oCorpo(i).dValore)
        Next
        ' At most eight VAT slots are read, and printing stops at the first slot whose code is 0.
        For i As Integer = 0 To 7
            If oTestata.nCodiva(i) = 0 Then Exit For
            Console.WriteLine("IVA {0,-3}  imponibile {1,10:N2}  imposta {2,10:N2}", oTestata.nCodiva(i), oTestata.dImponib(i), oTestata.dImposta(i))
        Next
        Console.WriteLine("Imponibile       {0,10:N2}", oTestata.dTotImpon)
        Console.WriteLine("IVA              {0,10:N2}", oTestata.dTotIva)
        Console.WriteLine("Totale documento {0,10:N2}", oTestata.dTotdoc)
        Console.WriteLine("Pagato           {0,10:N2}", oTestata.dPagato)
        Console.WriteLine("Da pagare        {0,10:N2}", oTestata.dRimanenza)
        Return 0
    End Function

End Module
