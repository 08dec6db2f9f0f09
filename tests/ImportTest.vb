''' <summary>J5, J36-J41: tickets, orders, advances, files, article lists and earlier purchases taken into the sale; order fulfilment.</summary>
Public Class ImportTest

    ''' <summary>
    ''' The customer 2000, the bill type and causale the orders need, and two
    ''' customer orders: n. 1 (5 Jan, payment 1, header discount 2) with 6 pens still open of 10,
    ''' n. 2 (10 Jan, payment 2, header discount 2.5) with 5 pens and 2 coffees.
    ''' </summary>
    Private Const DATI As String = _
        "INSERT INTO ANAGRA (codditt, an_conto, an_tipo, an_descr1, an_listino) VALUES ('DEMO', 2000, 'C', 'Rossi', 1);" & _
        "INSERT INTO TABTPBF (codditt, tb_codtpbf, tb_destpbf) VALUES ('DEMO', 1, 'Vendita');" & _
        "INSERT INTO TABCAUM (codditt, tb_codcaum, tb_descaum) VALUES ('DEMO', 1, 'Vendita');" & _
        "UPDATE TABPEVE SET tb_vcaumag = 1; UPDATE PERSONAL SET val = '1' WHERE pe_nome = 'RetailDefTipobf';" & _
        "INSERT INTO TESTORD (codditt, td_tipork, td_anno, td_serie, td_numord, td_conto, td_datord, td_codpaga, td_magaz, td_subcommeca, td_scont1)" & _
        " VALUES ('DEMO', 'R', 2024, ' ', 1, 2000, '2024-01-05 00:00:00', 1, 1, ' ', 2);" & _
        "INSERT INTO TESTORD (codditt, td_tipork, td_anno, td_serie, td_numord, td_conto, td_datord, td_codpaga, td_magaz, td_subcommeca, td_scont1)" & _
        " VALUES ('DEMO', 'R', 2024, ' ', 2, 2000, '2024-01-10 00:00:00', 2, 1, ' ', 2.5);" & _
        "INSERT INTO MOVORD (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_codart, mo_descr, mo_unmis, mo_ump, mo_quant, mo_quaeva, mo_prezzo, mo_codiva)" & _
        " VALUES ('DEMO', 'R', 2024, ' ', 1, 1, 'PENNA', 'Penna', 'PZ', 'PZ', 10, 4, 1, 22);" & _
        "INSERT INTO MOVORD (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_codart, mo_descr, mo_unmis, mo_ump, mo_quant, mo_prezzo, mo_codiva)" & _
        " VALUES ('DEMO', 'R', 2024, ' ', 2, 1, 'PENNA', 'Penna', 'PZ', 'PZ', 5, 1, 22);" & _
        "INSERT INTO MOVORD (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_codart, mo_descr, mo_unmis, mo_ump, mo_quant, mo_prezzo, mo_codiva)" & _
        " VALUES ('DEMO', 'R', 2024, ' ', 2, 2, 'CAFFE', 'Caffe', 'PZ', 'PZ', 2, 3, 10);"

    ''' <summary>A ticket for the customer 2000.</summary>
    Private Shared Function Cliente(ByVal b As Banco) As CLEREGSRE
        ' Sets customer 2000 on the new ticket's header, which the order and advance searches
        ' below rely on.
        b.Comanda().dttEt.Rows(0)("et_conto") = 2000
        Return b.oPos
    End Function

    ''' <summary>The import options of ImportaRighe for a ";" file with the layout strTracciato.</summary>
    Private Shared Function Opzioni(ByVal strFile As String, ByVal bTipoRiga As Boolean, ByVal strTracciato As String) As String()
        ' The options are identified only by position, so their order must be kept. Only the file
        ' path (index 3), the field separator ";" (11), the decimal mark "." (12), the line-type
        ' flag (16) and the layout (20) vary here.
        Return {"False", "", "False", strFile, "False", "False", "False", "False", "False", "", "", ";", ".", "False", "0", "0", bTipoRiga.ToString, "0", "0", "False", strTracciato}
    End Function

    Private Shared Function Valori(ByVal dtt As DataTable, ByVal strColonna As String) As String
        ' Each value goes through CLN__STD.NTSCStr and is trimmed before joining, so empty cells
        ' show up as blank segments, as in "|S|M|||".
        Return String.Join("|", dtt.Rows.Cast(Of DataRow).Select(Function(r) CLN__STD.NTSCStr(r(strColonna)).Trim))
    End Function

    <Fact>
    Public Sub ComandaStampataPerBarcodeEScelta()
        Dim b As New Banco
        Dim oPos As CLEREGSRE = b.Comanda()
        b.Riga("PENNA", 2)
        b.Riga("CAFFE")
        Assert.True(oPos.SalvaComanda("S"))
        Assert.True(oPos.NuovaComanda("DEMO", b.ds))
        ' Scanning the saved ticket's barcode copies its lines into the new ticket. The returned
        ' row itself stays Detached and is not added.
        Assert.Equal(DataRowState.Detached, b.Riga("GPVC000001").RowState)
        Assert.Equal("PENNA|CAFFE", Valori(oPos.dttEc, "ec_codart"))
        ' Each imported line records source ticket 1.
        Assert.Equal("1|1", Valori(oPos.dttEc, "xxo_comanda"))
        Assert.Equal(DataRowState.Detached, b.Riga("GPVC1").RowState)
        ' A second form of the same ticket's code is refused as already imported, and the line
        ' count stays 2.
        Assert.Contains(b.Messaggi, Function(m) m.Message = "La comanda è già stata importata.")
        Assert.Equal(2, oPos.dttEc.Rows.Count)

        Assert.True(oPos.NuovaComanda("DEMO", b.ds))
        Dim dtt As New DataTable
        Assert.True(oPos.CercaComande(dtt))
        ' The search result has no selection column, so the test adds xxt_sel and marks the first
        ' ticket.
        dtt.Columns.Add("xxt_sel")
        dtt.Rows(0)("xxt_sel") = "S"
        Assert.True(oPos.ImportaOrdini("C", dtt))
        Assert.Equal("PENNA|CAFFE", Valori(oPos.dttEc, "ec_codart"))
    End Sub

    <Fact>
    Public Sub RigheDaFileConTaglieMatricoleECodiceIgnoto()
        Dim b As New Banco(DATI)
        Dim oPos As CLEREGSRE = b.Comanda()
        Dim strFile As String = Path.GetTempFileName
        ' With line types on, lines starting 1 carry an article, lines starting 3 split the
        ' previous article by size, and lines starting 2 give serial numbers. The unknown code ZZZ
        ' ends the file.
        File.WriteAllText(strFile, "1;PENNA;2;0.90" & vbLf & "1;CAFFE;3;" & vbLf & "3;S;1;M;2" & vbLf & "1;PENNA;1;" & vbLf & "2;SN01;1" & vbLf & "2;SN02;1" & vbLf & "1;ZZZ;4;1.00")
        Assert.True(oPos.ImportaRighe(Opzioni(strFile, True, "art-Codice-10$qta-Quantita-5$prz-Prezzo-8"), ""))
        ' CAFFE 3 becomes sizes S (1) and M (2), and the PENNA line becomes one line per serial.
        Assert.Equal("PENNA|CAFFE|CAFFE|PENNA|PENNA|D", Valori(oPos.dttEc, "ec_codart"))
        Assert.Equal("2|1|2|1|1|1", Valori(oPos.dttEc, "ec_quant").Replace(".000000", ""))
        Assert.Equal("|S|M|||", Valori(oPos.dttEc, "ec_tctaglia"))
        Assert.Equal("|||SN01|SN02|", Valori(oPos.dttEc, "ec_matric"))
        ' The price 0.90 read from the file is kept on the first line.
        Assert.Equal(0.9D, CDec(oPos.dttEc.Rows(0)("ec_prezzo")))
        ' The unknown article is discarded: its descriptive line is not charged.
        Assert.Equal({"Articolo ZZZ non trovato.", "0"}, {oPos.dttEc.Rows(5)("ec_descr").ToString, CDec(oPos.dttEc.Rows(5)("ec_valore")).ToString("0")})
    End Sub

    <Fact>
    Public Sub OrdineInteroESecondoConAltroPagamento()
        Dim b As New Banco(DATI)
        Dim oPos As CLEREGSRE = Cliente(b)
        Dim dtt As New DataTable
        ' Both open orders of customer 2000 are listed.
        Assert.True(oPos.CercaTestateDaEvadere(dtt))
        Assert.Equal("1|2", Valori(dtt, "td_numord"))
        For Each r As DataRow In dtt.Rows : r("xx_sel") = "S" : Next
        ' The answer "NO" declines merging order 2, whose payment and header discount differ from
        ' order 1.
        b.Risposta = "NO"
        Assert.True(oPos.ImportaOrdini("T", dtt))
        Dim strDomanda As String = b.Messaggi.Single(Function(m) m.TipoEvento = "MSG_YESNO").Message
        Assert.Contains("- Codice pagamento 2", strDomanda)
        Assert.Contains("- Sconto 1 di testata 2,50%", strDomanda)
        Assert.Equal("PENNA", Valori(oPos.dttEc, "ec_codart"))
        ' Only order 1 is imported: 10 pens less the 4 already delivered gives 6.
        Assert.Equal({6D, 1D}, {CDec(oPos.dttEc.Rows(0)("ec_quant")), CDec(oPos.dttEc.Rows(0)("ec_ornum"))})
        ' The header takes order 1's payment 1 and discount 2.
        Assert.Equal({1D, 2D}, {CDec(oPos.dttEt.Rows(0)("et_codpaga")), CDec(oPos.dttEt.Rows(0)("et_scont1"))})
    End Sub

    <Fact>
    Public Sub EvasioneDaGrigliaEDaFile()
        Dim b As New Banco(DATI & "INSERT INTO BARCODE (codditt, bc_code, bc_codart, bc_unmis, bc_quant) VALUES ('DEMO', 'PEN4', 'PENNA', 'PZ', 4);" & _
                           "INSERT INTO SETTINGS (st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES ('Bsveboll', 'OPZIONI', '.', 'BarcodeConQta', '1')")
        Dim oPos As CLEREGSRE = Cliente(b)
        Dim dttFile As New DataTable
        ' Lists open order lines. The pens file below fills this table's quantities to deliver.
        Assert.True(oPos.CercaRigheDaEvadere(dttFile))
        Dim strFile As String = Path.GetTempFileName
        File.WriteAllText(strFile, "PENNA;8")
        Assert.True(oPos.ImportaRighe(Opzioni(strFile, False, "art-Codice-10$qta-Quantita-5-1"), "EVADI_DA_FILE"))
        ' The 8 pens fill order 1's 6 first and put the remaining 2 on order 2; the coffee gets 0.
        Assert.Equal("6|2|0", Valori(dttFile, "xx_quadaeva"))

        Dim dtt As New DataTable
        Assert.True(oPos.CercaRigheDaEvadere(dtt))
        ' A fresh list shows the open quantities: 6 and 5 pens, 2 coffees.
        Assert.Equal("6|5|2", Valori(dtt, "xx_qtares").Replace(".000000", ""))
        For i As Integer = 1 To 3
            ' With BarcodeConQta each PEN4 scan counts 4 pens, so three scans give 12 against 11
            ' open.
            Assert.True(oPos.ImpeProcessBarcode("PEN4", dtt, Nothing))
        Next
        ' The pen lines are full at 6 and 5, the extra pen finds no order line and raises the
        ' message, and the coffee is untouched.
        Assert.Equal("6|5|0", Valori(dtt, "xx_quadaeva"))
        Assert.Equal("S|S|", Valori(dtt, "xx_flevasdaeva"))
        Assert.Contains(b.Messaggi, Function(m) m.Message = "Non sono presenti righe d'ordine per l'articolo selezionato")
        dtt.Rows(2)("xx_quadaeva") = 0.5D
        ' A partial 0.5 on the coffee line sets its flag to "C" without the flag being assigned.
        Assert.Equal("C", dtt.Rows(2)("xx_flevasdaeva"))
        dtt.Rows(2)("xx_quadaeva") = 2D
        dtt.Rows(2)("xx_flevasdaeva") = "C"
        ' The full residue of 2 forced to "C" is rejected.
        Assert.False(oPos.SalvaIMPE(dtt))
        dtt.Rows(2)("xx_quadaeva") = 3D
        dtt.Rows(2)("xx_flevasdaeva") = "C"
        ' 3 exceeds the 2 coffees still open and is rejected.
        Assert.False(oPos.SalvaIMPE(dtt))
        dtt.Rows(2)("xx_quadaeva") = 2D
        ' Assigned alone, 2 is accepted, unlike the same value forced to "C" above.
        Assert.True(oPos.SalvaIMPE(dtt))
        Assert.True(oPos.ImportaOrdini("R", dtt))
        Assert.Equal("PENNA|PENNA|CAFFE", Valori(oPos.dttEc, "ec_codart"))
        ' Lines follow the order lines: a pen from order 1, then a pen and coffee from order 2.
        Assert.Equal("1|2|2", Valori(oPos.dttEc, "ec_ornum"))
    End Sub

    <Fact>
    Public Sub AccontoResiduoComeRigaNegativa()
        Dim b As New Banco(DATI & "INSERT INTO TABTPBF (codditt, tb_codtpbf, tb_destpbf, tb_flacconto) VALUES ('DEMO', 5, 'Acconto', 'S');" & _
                           "INSERT INTO TESTMAG (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_conto, tm_tipobf, tm_datdoc, tm_totdoc, tm_codiva_1)" & _
                           " VALUES ('DEMO', 'A', 2024, ' ', 3, 2000, 5, '2024-01-02 00:00:00', 122, 22);" & _
                           "INSERT INTO MOVMAG (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_valore) VALUES ('DEMO', 'A', 2024, ' ', 3, 1, 'D', 100);" & _
                           "INSERT INTO MOVMAG (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_valore, mm_actipo, mm_acanno, mm_acserie, mm_acnum)" & _
                           " VALUES ('DEMO', 'B', 2024, ' ', 9, 1, 'D', -30, 'A', 2024, ' ', 3);" & _
                           "INSERT INTO SETTINGS (st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES ('Bsveboll', 'OPZIONI', '.', 'DescrLinguaRifAcc', '0' || char(59) || 'Storno acconto')")
        Dim oPos As CLEREGSRE = b.Comanda()
        ' No advance is found until the customer is set.
        Assert.False(oPos.EsisteAcconto())
        oPos.dttEt.Rows(0)("et_conto") = 2000
        Assert.True(oPos.EsisteAcconto())
        b.Riga("PENNA", 100)
        Dim dtt As New DataTable
        Assert.True(oPos.CercaAcconti(dtt))
        ' The advance line of 100 has 30 already deducted by document B 9, leaving 70.
        Assert.Equal({30D, 70D}, {CDec(dtt.Rows(0)("tm_totacceva")), CDec(dtt.Rows(0)("xxa_accresiduo"))})
        dtt.Rows(0)("xxa_seleziona") = "S"
        ' The advance is added after the pen line as a D line at -70, with document 3 as
        ' reference.
        Assert.True(oPos.ImportaOrdini("A", dtt))
        Dim r As DataRow = oPos.dttEc.Rows(1)
        Assert.Equal({"D", "3"}, {r("ec_codart").ToString, r("ec_acnum").ToString})
        Assert.Equal(-70D, CDec(r("ec_prezzo")))
        Assert.StartsWith("Storno acconto 3 (", r("ec_descr").ToString)
        oPos.CercaAcconti(dtt)
        dtt.Rows(0)("xxa_seleziona") = "S"
        ' Selecting the same advance again is refused.
        Assert.False(oPos.ImportaOrdini("A", dtt))
        Assert.Contains(b.Messaggi, Function(m) m.Message = "Documento di acconto già inserito.")
    End Sub

    <Fact>
    Public Sub DocumentoDiAccontoPredisposto()
        Dim b As New Banco(DATI)
        Dim oPos As CLEREGSRE = b.Comanda()
        ' The header is copied with customer 2000 and ticket 12 before NuovaComanda, so these
        ' values survive the new ticket.
        Dim dttOld As DataTable = oPos.dttEt.Copy
        dttOld.Rows(0)("et_conto") = 2000
        dttOld.Rows(0)("et_numcom") = 12
        oPos.NuovaComanda("DEMO", New DataSet)
        ' Sets up an advance document of 50 from the old header: type A for the same customer,
        ' with one D line whose description is the header reference.
        oPos.PredisponiDocumentoAcconto(dttOld, 50D)
        Assert.Equal({"A", "2000"}, {oPos.dttEt.Rows(0)("et_tipork").ToString, oPos.dttEt.Rows(0)("et_conto").ToString})
        Assert.StartsWith("Imp. cl. 12 del ", oPos.dttEt.Rows(0)("et_riferim").ToString)
        Assert.Equal({"D", oPos.dttEt.Rows(0)("et_riferim").ToString}, {oPos.dttEc.Rows(0)("ec_codart").ToString, oPos.dttEc.Rows(0)("ec_descr").ToString})
        Assert.Equal(50D, CDec(oPos.dttEc.Rows(0)("ec_prezzo")))
    End Sub

    <Fact>
    Public Sub ListaArticoliEAcquistiPrecedenti()
        Dim b As New Banco(DATI & "INSERT INTO TABLSAR (codditt, tb_codlsar, tb_deslsar) VALUES ('DEMO', 4, 'Vetrina');" & _
                           "INSERT INTO LISTSAR (codditt, lsa_codlsar, lsa_riga, lsa_codart, lsa_esist) VALUES ('DEMO', 4, 1, 'PENNA', 3);" & _
                           "INSERT INTO LISTSAR (codditt, lsa_codlsar, lsa_riga, lsa_codart, lsa_esist) VALUES ('DEMO', 4, 2, 'CAFFE', 2);" & _
                           "INSERT INTO MOVMAG (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart) VALUES ('DEMO', 'B', 2024, 'A', 45, 3, 'CAFFE');" & _
                           "INSERT INTO SETTINGS (st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES ('Bsregsre', 'OPZIONI', '.', 'RifDocStoricoInNote', '1')")
        Dim oPos As CLEREGSRE = b.Comanda()
        ' Imports list 4 with the quantities stored in the list (3 pens, 2 coffees).
        Assert.True(oPos.ImportaDaLista(4, True))
        Assert.Equal("PENNA|CAFFE", Valori(oPos.dttEc, "ec_codart"))
        Assert.Equal({3D, 2D}, {CDec(oPos.dttEc.Rows(0)("ec_quant")), CDec(oPos.dttEc.Rows(1)("ec_quant"))})
        ' After this import both the list rows and its table entry are gone, so the second call
        ' fails.
        Assert.Equal(0, b.Leggi("SELECT * FROM LISTSAR").Rows.Count + b.Leggi("SELECT * FROM TABLSAR").Rows.Count)
        Assert.False(oPos.ImportaDaLista(4, True))

        Dim dttPrec As DataTable = b.Leggi("SELECT mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, ' ' AS xx_taglia FROM MOVMAG")
        Assert.True(oPos.ImportaPrecAcquisti(dttPrec.Select()))
        Assert.Equal("CAFFE", oPos.dttEc.Rows(2)("ec_codart"))
        ' With RifDocStoricoInNote set, the line's note cites the source document's year,
        ' number/series and row.
        Assert.Equal("Rif. a D.D.T.emesso anno 2024 num. 45/A riga 3", oPos.dttEc.Rows(2)("ec_note"))
    End Sub

    <Fact>
    Public Sub DocumentoRetailRisalvatoNonRetailRifiutato()
        Dim b As New Banco(DATI)
        Dim oPos As CLEREGSRE = b.Comanda()
        b.Riga("PENNA", 2)
        ' Generates the document directly from the ticket, without the yes/no path.
        Assert.True(oPos.GeneraDocumento(False))
        b.Esegui("UPDATE TESTMAGC SET tm_retail = 'N'")
        ' Once TESTMAGC marks it as not retail, reopening is refused with the GPV message.
        Assert.False(oPos.NuovoDocDaImportExport("DEMO", "C", Today.Year, "", 1))
        Assert.Contains(b.Messaggi, Function(m) m.Message = "Il documento non è codificato come documento GPV")
        b.Esegui("UPDATE TESTMAGC SET tm_retail = 'S'")
        Assert.True(oPos.NuovoDocDaImportExport("DEMO", "C", Today.Year, "", 1))
        ' Reopened as retail, the document takes this machine's name as its et_codrepc.
        Assert.Equal(Environment.MachineName, oPos.dttEt.Rows(0)("et_codrepc").ToString)
    End Sub

End Class
