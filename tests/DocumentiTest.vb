''' <summary>J23-J27: the sale turned into its document; documents opened, saved, cancelled and searched; the figurative invoice; the stock check.</summary>
Public Class DocumentiTest

    ''' <summary>A ticket with a line of 2 pens and one of coffee.</summary>
    Private Shared Function Vendita(ByVal b As Banco) As CLEREGSRE
        ' The ticket is opened before any line is added, and the object returned is the one Banco
        ' drove, so callers can inspect its header and lines afterwards.
        b.Comanda()
        b.Riga("PENNA", 2)
        b.Riga("CAFFE", 1)
        Return b.oPos
    End Function

    ''' <summary>
    ''' Builds a numbering row for type strTipo, series strSerie and the current year whose last
    ''' used number is nUltimo, so the next document takes nUltimo + 1. For example, Numera("C", 6)
    ''' makes the receipt number 7.
    ''' </summary>
    Private Shared Function Numera(ByVal strTipo As String, ByVal nUltimo As Integer, Optional ByVal strSerie As String = "") As String
        Return "INSERT INTO NUMERAZ (codditt, nu_tipo, nu_serie, nu_anno, nu_numero) VALUES ('DEMO', '" & strTipo & "', '" & strSerie & "', " & Today.Year & ", " & nUltimo & ");"
    End Function

    <Fact>
    Public Sub ComandaDiventaCorrispettivoNumerato()
        ' The receipt counter starts at 6, so this sale must become receipt 7.
        Dim b As New Banco(Numera("C", 6))
        Dim oPos As CLEREGSRE = Vendita(b)
        Assert.True(oPos.SalvaComanda("S"))
        ' The total is captured in invariant culture with two decimals, so it matches the
        ' dot-separated output of printf('%.2f') in the query below.
        Dim strTotale As String = CDec(oPos.dttEt.Rows(0)("et_totdoc")).ToString("0.00", Globalization.CultureInfo.InvariantCulture)
        b.Genera()
        ' The document is expected as type C, number 7, on account 1000, with the ticket's total.
        Assert.Equal("C|7|1000|" & strTotale, b.Righe("SELECT tm_tipork, tm_numdoc, tm_conto, printf('%.2f', tm_totdoc) FROM TESTMAG"))
        Assert.Equal("PENNA|2;CAFFE|1", b.Righe("SELECT mm_codart, CAST(mm_quant AS INT) FROM MOVMAG WHERE mm_tipork = 'C' AND mm_numdoc = 7 ORDER BY mm_riga"))
        ' Once the ticket has become a receipt, no TESTCOM rows remain.
        Assert.Equal("0", b.Righe("SELECT COUNT(*) FROM TESTCOM"))
        ' The counter has advanced from 6 to 7, and the ticket header carries the same number.
        Assert.Equal("7", b.Righe("SELECT nu_numero FROM NUMERAZ WHERE nu_tipo = 'C'"))
        Assert.Equal(7, CInt(oPos.dttEt.Rows(0)("et_numcom")))
    End Sub

    <Fact>
    Public Sub VenditaDiIeriChiedeLaDataDiOggi()
        Dim b As New Banco
        Dim oPos As CLEREGSRE = Vendita(b)
        ' The ticket is dated yesterday before generation, which must trigger a yes/no question
        ' about the date.
        oPos.dttEt.Rows(0)("et_datcom") = Today.AddDays(-1)
        b.Genera()
        Assert.Contains(b.Messaggi, Function(m) m.TipoEvento = "MSG_YESNO" AndAlso m.Message.Contains("non è quella odierna"))
        ' Whatever the question shows, the stored document is dated today.
        Assert.Equal(Today, CDate(b.Leggi("SELECT tm_datdoc FROM TESTMAG").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub DocumentoRiapertoRisalvatoECancellato()
        Dim b As New Banco
        Dim oPos As CLEREGSRE = Vendita(b)
        Dim dTotale As Decimal = CDec(oPos.dttEt.Rows(0)("et_totdoc"))
        b.Genera()
        b.Messaggi.Clear()
        ' With no numbering row the first receipt is number 1 of the current year with an empty
        ' series. The captured messages become the failure text, so a refusal explains itself.
        Assert.True(oPos.ApriDocu("C", Today.Year, "", 1, b.ds), String.Join(" / ", b.Messaggi.Select(Function(m) m.Message)))
        ' A reopened document reports type D and is not new.
        Assert.Equal({"D", "False"}, {oPos.strTipo, oPos.bNew.ToString})
        Assert.Equal("PENNA|CAFFE", String.Join("|", oPos.dttEc.Rows.Cast(Of DataRow).Select(Function(r) r("ec_codart").ToString)))
        ' After reopening, both the document total and the amount still to pay equal the total
        ' before generation.
        Assert.Equal({dTotale, dTotale}, {CDec(oPos.dttEt.Rows(0)("et_totdoc")), CDec(oPos.dttEt.Rows(0)("xx_dapagare"))})
        Assert.DoesNotContain(b.Messaggi, Function(m) m.TipoEvento = "" AndAlso m.Message <> "")
        ' Saving again must replace the document rather than add to it: one header and two lines
        ' remain.
        Assert.True(oPos.SalvaComanda("S"))
        Assert.Equal("1|2", b.Righe("SELECT (SELECT COUNT(*) FROM TESTMAG), (SELECT COUNT(*) FROM MOVMAG)"))
        Assert.True(oPos.CancellaDocumento())
        ' Cancelling removes the header, the lines and the TESTMAGC row together.
        Assert.Equal("0|0|0", b.Righe("SELECT (SELECT COUNT(*) FROM TESTMAG), (SELECT COUNT(*) FROM MOVMAG), (SELECT COUNT(*) FROM TESTMAGC)"))
    End Sub

    <Fact>
    Public Sub FatturaFigurativaDelCorrispettivo()
        ' The invoice series is a single space, the same series value the other seeded documents
        ' use. The last invoice is 3, so the figurative invoice must be number 4.
        Dim b As New Banco(Numera("A", 3, " "))
        Dim oPos As CLEREGSRE = Vendita(b)
        b.Genera()
        ' The receipt is reopened first, because the figurative invoice is generated from the
        ' loaded document.
        oPos.ApriDocu("C", Today.Year, "", 1, b.ds)
        Dim dttOut As DataTable = Nothing
        Assert.True(oPos.GeneraFatturaFigurativa(dttOut))
        Assert.Equal("A|4", dttOut.Rows(0)("et_tipork").ToString & "|" & dttOut.Rows(0)("et_numdoc").ToString)
        ' The invoice copies the receipt's account and total; the next assertion compares the
        ' lines field by field.
        Assert.Equal(b.Righe("SELECT tm_conto, tm_totdoc FROM TESTMAG WHERE tm_tipork = 'C'"), b.Righe("SELECT tm_conto, tm_totdoc FROM TESTMAG WHERE tm_tipork = 'A' AND tm_numdoc = 4"))
        Assert.Equal(b.Righe("SELECT mm_riga, mm_codart, mm_quant, mm_valore FROM MOVMAG WHERE mm_tipork = 'C'"), _
                     b.Righe("SELECT mm_riga, mm_codart, mm_quant, mm_valore FROM MOVMAG WHERE mm_tipork = 'A' AND mm_numdoc = 4"))
        ' Issuing the invoice advances the A counter to 4.
        Assert.Equal("4", b.Righe("SELECT nu_numero FROM NUMERAZ WHERE nu_tipo = 'A'"))
    End Sub

    <Fact>
    Public Sub EsistenzaInsufficienteBloccaLaVendita()
        ' Sales unload warehouse 1, where pens are checked: 1 in stock, 10 committed.
        Dim b As New Banco("INSERT INTO TABCAUM (codditt, tb_codcaum, tb_descaum, tb_esist) VALUES ('DEMO', 1, 'Vendita', -1);" & _
                           "UPDATE TABPEVE SET tb_vcaumag = 1; UPDATE ARTICO SET ar_stainv = 'S', ar_gescomm = 'S' WHERE ar_codart = 'PENNA';" & _
                           "INSERT INTO COMMESS (codditt, co_comme, co_descr1) VALUES ('DEMO', 5, 'Cantiere');" & _
                           "INSERT INTO SETTINGS (st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES ('Bsregsre', 'OPZIONI', '.', 'Test_esistenza', 'B');" & _
                           "INSERT INTO ARTPRO (codditt, ap_codart, ap_magaz, ap_esist, ap_impeg) VALUES ('DEMO', 'PENNA', 1, 1, 10)")
        Dim oPos As CLEREGSRE = Vendita(b)
        ' The default check refuses the sale: warehouse 1 holds 1 pen, and the message names the
        ' article, the warehouse and the stock.
        Assert.False(oPos.CheckEsistFinale())
        Assert.Contains(b.Messaggi, Function(m) m.Message.Contains("'PENNA' sul magazzino 1") AndAlso m.Message.Contains("quantità esistente 1"))
        ' The lower-case mode "b" is refused just like "B".
        oPos.strTestEsist = "b"
        Assert.False(oPos.CheckEsistFinale())
        ' By job order, with stock less committed plus ordered: job 5 has 3 pens, nothing committed.
        b.Esegui("INSERT INTO ARTPRO (codditt, ap_codart, ap_magaz, ap_commeca, ap_esist) VALUES ('DEMO', 'PENNA', 1, 5, 3)")
        oPos.bTestEsistPerComm = True
        oPos.strTestEsistCome = "I"
        oPos.dttEc.Rows(0)("ec_commeca") = 5
        Assert.True(oPos.CheckEsistFinale())
        Dim dDisp, dNetta, dCosto, dOrd, dImp, dPren, dEsist As Decimal
        oPos.bVisProgr = True
        ' The expected stock of 4 matches the 1 + 3 pens of the two ARTPRO rows, and -6 matches 4
        ' less the 10 committed.
        oPos.Leggidisponibilita("PENNA", 1, 0, 0, dDisp, dNetta, dCosto, dOrd, dImp, dPren, dEsist)
        Assert.Equal({-6D, 4D}, {dDisp, dEsist})
    End Sub

    <Fact>
    Public Sub DocumentiMuovonoLEsistenza()
        ' Sales unload warehouse 1 (causale 1, sign -1), where 5 pens are in stock.
        Dim b As New Banco("INSERT INTO TABCAUM (codditt, tb_codcaum, tb_descaum, tb_esist) VALUES ('DEMO', 1, 'Vendita', -1);" & _
                           "UPDATE TABPEVE SET tb_vcaumag = 1; UPDATE ARTICO SET ar_stainv = 'S' WHERE ar_codart = 'PENNA';" & Numera("A", 0, " ") & _
                           "INSERT INTO SETTINGS (st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES ('Bsregsre', 'OPZIONI', '.', 'Test_esistenza', 'B');" & _
                           "INSERT INTO ARTPRO (codditt, ap_codart, ap_magaz, ap_esist) VALUES ('DEMO', 'PENNA', 1, 5)")
        ' Comanda returns the ticket object, so no separate Vendita call is needed here.
        Dim oPos As CLEREGSRE = b.Comanda()
        b.Riga("PENNA", 4)
        ' Selling 4 of the 5 pens leaves 1 in stock.
        b.Genera()
        ' The figurative invoice of the receipt moves no goods again.
        oPos.ApriDocu("C", Today.Year, "", 1, b.ds)
        Dim dttOut As DataTable = Nothing
        Assert.True(oPos.GeneraFatturaFigurativa(dttOut))
        ' A fresh ticket in the same object: 2 pens are requested while only 1 is left, which
        ' shows the invoice did not unload the stock again.
        oPos.NuovaComanda("DEMO", b.ds)
        b.Riga("PENNA", 2)
        Assert.False(oPos.CheckEsistFinale())
        Assert.Contains(b.Messaggi, Function(m) m.Message.Contains("quantità occorrente 2, quantità esistente 1"))
        ' The receipt cancelled gives its pens back.
        oPos.ApriDocu("C", Today.Year, "", 1, b.ds)
        ' Cancelling the receipt restores the 4 pens, bringing stock back to 5.
        Assert.True(oPos.CancellaDocumento())
        Assert.Equal("5", b.Righe("SELECT CAST(ap_esist AS INT) FROM ARTPRO"))
    End Sub

    <Fact>
    Public Sub IntrastatVuoleLaNomenclatura()
        Dim b As New Banco("INSERT INTO TABNTRA (codditt, tb_codntra, tb_desntra) VALUES ('DEMO', 1, 'Vendita');" & _
                           "INSERT INTO TARIC (codditt, ta_codnomc, ta_descr) VALUES ('DEMO', '09012100', 'Caffe torrefatto');" & _
                           "UPDATE ARTICO SET ar_codnomc = '09012100' WHERE ar_codart = 'CAFFE'")
        Dim oPos As CLEREGSRE = Vendita(b)
        ' An Intrastat nature is set, so every article line needs a combined nomenclature code;
        ' only CAFFE has one.
        oPos.dttEt.Rows(0)("et_codntra") = 1
        Assert.False(oPos.GeneraDocumento(False))
        ' The expected text is matched exactly, including the double space after the row number.
        Assert.True(b.Messaggio("L'articolo PENNA nella riga 1  non possiede il Codice nomenclatura combinata"))
        oPos.NuovaComanda("DEMO", b.ds)
        oPos.dttEt.Rows(0)("et_codntra") = 1
        b.Riga("CAFFE", 1)
        ' A ticket holding only CAFFE passes the same check and generates.
        b.Genera()
    End Sub

    <Fact>
    Public Sub CercaDocPerClienteEData()
        Dim b As New Banco
        Vendita(b)
        b.Genera()
        Dim dtt As DataTable = Nothing
        ' Search by customer 1000 over today only; the receipt is found as C 1.
        Assert.True(b.oPos.CercaDoc(1000, Today, Today, 0, "", 0, False, False, True, False, False, False, False, False, False, False, False, False, 0, dtt))
        Assert.Equal("C|1|1000", String.Join("|", dtt.Rows(0)("et_tipork"), dtt.Rows(0)("et_numdoc"), dtt.Rows(0)("et_conto")))
        ' The same result table is reused; a customer without documents leaves it empty.
        b.oPos.CercaDoc(2001, Today, Today, 0, "", 0, False, False, True, False, False, False, False, False, False, False, False, False, 0, dtt)
        Assert.Equal(0, dtt.Rows.Count)
        ' A date range after today also finds nothing.
        b.oPos.CercaDoc(1000, Today.AddDays(1), Today.AddDays(2), 0, "", 0, False, False, True, False, False, False, False, False, False, False, False, False, 0, dtt)
        Assert.Equal(0, dtt.Rows.Count)
    End Sub

    <Fact>
    Public Sub OrdineFermoAllaLicenza()
        Dim b As New Banco
        Dim oPos As CLEREGSRE = Vendita(b)
        oPos.dttEt.Rows(0)("et_tipork") = "R"
        ' The assignment of "R" does not hold: reading the field right away gives "C" again.
        Assert.Equal("C", oPos.dttEt.Rows(0)("et_tipork"))
        b.Genera()
        Assert.Equal("C", b.Righe("SELECT tm_tipork FROM TESTMAG"))
        ' The generated document stays a receipt, and no order is written.
        Assert.Equal("0", b.Righe("SELECT COUNT(*) FROM TESTORD"))
    End Sub

End Class
