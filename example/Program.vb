''' <summary>
''' The host's part: opens (or creates) a database file, creates the application object, the
''' shared business library and the sale entity as the host screen would, and runs a sale.
''' Usage: Example.exe [database file]
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        ' The point of sale works in Italian: dates, amounts and the hour,minute figures it builds.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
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
        StampaRighe(oPos)

        ' The header: the customer and the payment, then the totals.
        With oPos.dttEt.Rows(0)
            .Item("et_conto") = 2001
            .Item("et_codpaga") = 2
            .Item("et_tipobf") = 2
            oPos.CalcolaTotali()
            Console.WriteLine("Cliente " & .Item("et_conto").ToString & " " & oPos.dttClie.Rows(0)("an_descr1").ToString & _
                              ", pagamento " & .Item("et_codpaga").ToString & " " & .Item("xx_codpaga").ToString & ", agente " & .Item("xx_codagen").ToString)
            Console.WriteLine("Merce " & Imp(.Item("et_totmerce")) & ", imponibile " & Imp(.Item("xx_totimpon")) & ", IVA " & Imp(.Item("xx_totiva")) & _
                              ", totale " & Imp(.Item("et_totdoc")) & ", pagato " & Imp(.Item("et_pagato")))
            For i As Integer = 1 To 8
                If CInt(.Item("et_codiva_" & i)) <> 0 Then Console.WriteLine("  IVA " & .Item("et_codiva_" & i).ToString & ": imponibile " & _
                                                                          Imp(.Item("et_imponib_" & i)) & ", imposta " & Imp(.Item("et_imposta_" & i)))
            Next
        End With

        ' The ticket saved, then reopened by its number.
        Dim lNumcom As Integer = CInt(oPos.dttEt.Rows(0)("et_numcom"))
        If Not oPos.SalvaComanda("S") OrElse Not oPos.NuovaComanda("DEMO", ds) Then Return
        oPos.ApriDocu(" ", 0, " ", lNumcom, ds)
        Console.WriteLine("Comanda n. " & oPos.dttEt.Rows(0)("et_numcom").ToString & " riaperta: cliente " & oPos.dttEt.Rows(0)("et_conto").ToString & _
                          ", totale " & Imp(oPos.dttEt.Rows(0)("et_totdoc")))
        StampaRighe(oPos)

        ' The ticket becomes its document (a receipt), read back from the database.
        If Not oPos.GeneraDocumento(False) Then Return
        For Each dtr As DataRow In oMenu.ocldBase.OpenRecordset("SELECT tm_tipork, tm_numdoc, tm_anno, tm_totdoc, (SELECT COUNT(*) FROM MOVMAG WHERE mm_tipork = tm_tipork" & _
                                                                " AND mm_anno = tm_anno AND mm_serie = tm_serie AND mm_numdoc = tm_numdoc) AS righe FROM TESTMAG" & _
                                                                " WHERE tm_tipork = @p0 AND tm_anno = @p1 AND tm_numdoc = @p2", oPos.dttEt.Rows(0)("et_tipork"), _
                                                                oPos.dttEt.Rows(0)("et_anno"), oPos.dttEt.Rows(0)("et_numcom")).Rows
            Console.WriteLine("Documento " & dtr("tm_tipork").ToString & " n. " & dtr("tm_numdoc").ToString & "/" & dtr("tm_anno").ToString & _
                              ": " & dtr("righe").ToString & " righe, totale " & Imp(dtr("tm_totdoc")))
        Next

        ' The receipt printed on the cash register: its program (the stand-in) answers in its folder.
        oPos.GetRegistratoreCassa()
        Dim dtrReg As DataRow = oPos.dttRegistratore.Rows(0)
        Dim strFile As String = Path.Combine(Path.GetFullPath(dtrReg("tb_dirfile").ToString), dtrReg("tb_sanomefile").ToString)
        Directory.CreateDirectory(Path.GetDirectoryName(strFile))
        Dim oReg As Diagnostics.Process = Registratore(Path.GetDirectoryName(strFile), dtrReg("tb_sanomefile").ToString, dtrReg("tb_safilesema").ToString, "15")
        Dim bStampato As Boolean = oPos.FileRegcassa()
        oReg.WaitForExit(15000)
        Console.WriteLine("File per il registratore " & strFile & ":" & vbCrLf & File.ReadAllText(strFile).TrimEnd)
        Dim dttSco As New DataTable
        If bStampato AndAlso oPos.CheckScontrinoStampato(dttSco) Then
            Console.WriteLine("Scontrino n. " & dttSco.Rows(0)("tm_numsco").ToString & " del " & CDate(dttSco.Rows(0)("tm_datsco")).ToShortDateString & _
                              " alle " & CDec(dttSco.Rows(0)("tm_orasco")).ToString("00.00").Replace(",", ":").Replace(".", ":"))
        End If
    End Sub

    ''' <summary>Starts the cash-register program that stands next to this one (through mono on Mono).</summary>
    Function Registratore(ByVal ParamArray arArgomenti() As String) As Diagnostics.Process
        Dim strExe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Registratore.exe")
        Dim strArg As String = """" & String.Join(""" """, arArgomenti) & """"
        If Type.GetType("Mono.Runtime") IsNot Nothing Then Return Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", """" & strExe & """ " & strArg) With {.UseShellExecute = False})
        Return Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo(strExe, strArg) With {.UseShellExecute = False})
    End Function

    Sub StampaRighe(ByVal oPos As CLEREGSRE)
        For Each dtr As DataRow In oPos.dttEc.Rows
            Console.WriteLine("Riga " & dtr("ec_riga").ToString & ": " & dtr("ec_descr").ToString & ", quantita " & CDec(dtr("ec_quant")).ToString("0.###") & _
                              ", prezzo " & Imp(dtr("ec_prezzo")) & ", IVA " & dtr("ec_codiva").ToString & ", valore " & Imp(dtr("ec_valore")))
        Next
    End Sub

    Function Imp(ByVal oValore As Object) As String
        Return CDec(oValore).ToString("0.00")
    End Function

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
