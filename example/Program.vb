''' <summary>
''' The host's part: opens (or creates) a database file, creates the application object, the
''' shared business library and the sale entity as the host screen would, and runs a sale.
''' Usage: Example.exe [database file]
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        Dim strDb As String = If(args.Length > 0, args(0), "pos.db")
        Dim bNuovo As Boolean = Not File.Exists(strDb)

        Dim oApp As New CLE__APP(strDb, "DEMO", "cassiere")
        Dim oMenu As New CLELBMENU
        oMenu.Init(oApp, Nothing)
        If bNuovo Then CaricaDatiDemo(oMenu.ocldBase)

        Dim oPos As New CLEREGSRE
        AddHandler oPos.RemoteEvent, AddressOf Evento
        oPos.Init(oApp, Nothing, oMenu, "", False, "", "")
        oPos.LeggiOpzioniRegistro()
        oPos.LeggePevePeac()
        oPos.VerificaPuntoCassaFittizio()
        Console.WriteLine("Postazione: " & oPos.dttPC.Rows(0)("tb_desrepc").ToString & _
                          ", reparto: " & oPos.dttReparto.Rows(0)("tb_desrere").ToString & _
                          ", negozio: " & oPos.dttNegozio.Rows(0)("tb_desstab").ToString)

        Dim ds As New DataSet
        If Not oPos.NuovaComanda("DEMO", ds) Then Return
        With oPos.dttEt.Rows(0)
            Console.WriteLine("Comanda n. " & .Item("et_numcom").ToString & " del " & CDate(.Item("et_datcom")).ToShortDateString & _
                              ": cliente " & .Item("et_conto").ToString & ", pagamento " & .Item("et_codpaga2").ToString & _
                              ", magazzino " & .Item("et_magaz").ToString)
        End With

        ' One line by article code and one by barcode, entered as the screen enters them.
        Riga(oPos, "PENNA", 2)
        Riga(oPos, "8009876543217", 0)
        For Each dtr As DataRow In oPos.dttEc.Rows
            Console.WriteLine("Riga " & dtr("ec_riga").ToString & ": " & dtr("ec_descr").ToString & ", quantita " & CDec(dtr("ec_quant")).ToString("0.###") & _
                              ", prezzo " & CDec(dtr("ec_prezzo")).ToString("0.00") & ", IVA " & dtr("ec_codiva").ToString & ", valore " & CDec(dtr("ec_valore")).ToString("0.00"))
        Next
    End Sub

    ''' <summary>A new line: the code (article or barcode), the quantity when given, then the checks and the save on confirm.</summary>
    Sub Riga(ByVal oPos As CLEREGSRE, ByVal strCodice As String, ByVal dQuant As Decimal)
        Dim dtr As DataRow = oPos.dttEc.NewRow
        oPos.dttEc.Rows.Add(dtr)
        dtr("ec_codart") = strCodice
        If dtr.RowState = DataRowState.Detached Then Return
        If dQuant <> 0 Then dtr("ec_quant") = dQuant
        Dim nRow As Integer = oPos.dttEc.Rows.IndexOf(dtr)
        If oPos.CorpoTestPreSalva(oPos.dttEc, nRow) Then oPos.RecordSalva(nRow, False, Nothing)
    End Sub

    ''' <summary>Shows what the entity says; answers its questions "YES".</summary>
    Sub Evento(ByVal sender As Object, ByRef e As NTSEventArgs)
        If (e.TipoEvento = "" AndAlso e.Message <> "") OrElse e.TipoEvento.StartsWith("MSG") Then Console.WriteLine("[" & If(e.TipoEvento = "", "MSG", e.TipoEvento) & "] " & e.Message)
        If e.TipoEvento.StartsWith("MSG_YESNO") Then e.RetValue = "YES"
    End Sub

    Sub CaricaDatiDemo(ByVal oDal As CLD__BASE)
        Dim strDati As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "demo.sql"))
        For Each strStmt As String In strDati.Split(";"c)
            If strStmt.Trim <> "" Then oDal.Execute(strStmt, Environment.MachineName)
        Next
    End Sub

End Module
