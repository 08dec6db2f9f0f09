''' <summary>J4, J14, J15, J17-J22: customer, header, payments, totals, instalments and the ticket.</summary>
Public Class TestataTest

    <Fact>
    Public Sub ClienteRiportaDatiListinoEPagamentoERiprezza()
        ' Customer 2001 is moved to list 5, where PENNA costs 0.8.
        Dim b As New Banco("INSERT INTO TABLIST (codditt, tb_codlist, tb_deslist) VALUES ('DEMO', 5, 'Rivenditori');" & _
                           "INSERT INTO LISTINI (codditt, lc_codart, lc_listino, lc_prezzo) VALUES ('DEMO', 'PENNA', 5, 0.8);" & _
                           "UPDATE ANAGRA SET an_listino = 5 WHERE an_conto = 2001")
        Dim oPos As CLEREGSRE = b.Comanda()
        Dim r As DataRow = b.Riga("PENNA", 2)
        With oPos.dttEt.Rows(0)
            ' Choosing the customer is expected to copy its payment, agent, carrier, freight terms
            ' and list into the header.
            .Item("et_conto") = 2001
            Assert.Equal(3, CInt(.Item("et_codpaga")))
            Assert.Equal("Ricevuta bancaria 30-60 gg", .Item("xx_codpaga").ToString)
            Assert.Equal("Mario Bianchi", .Item("xx_codagen").ToString)
            Assert.Equal("Corriere espresso", .Item("xx_vettor").ToString)
            Assert.Equal("F", .Item("et_porto").ToString)
            Assert.Equal(5, CInt(.Item("et_listino")))
        End With
        ' The line entered earlier is repriced from the new list: 2 × 0.8 = 1.6.
        Assert.Equal({0.8D, 1.6D}, {CDec(r("ec_prezzo")), CDec(r("ec_valore"))})
    End Sub

    <Fact>
    Public Sub ClienteBloccatoOFuoriFido()
        ' Customer 2002 has a fixed block. Customer 2003 has a credit limit of 100 but already
        ' owes 150 on a document, and Contr_fido_insol turns the credit check on.
        Dim b As New Banco("INSERT INTO ANAGRA (codditt, an_conto, an_blocco) VALUES ('DEMO', 2002, 'B');" & _
                           "INSERT INTO ANAGRA (codditt, an_conto, an_fido) VALUES ('DEMO', 2003, 100);" & _
                           "INSERT INTO TESTMAG (codditt, tm_tipork, tm_conto, tm_totdoc) VALUES ('DEMO', 'A', 2003, 150);" & _
                           "INSERT INTO SETTINGS (st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES ('BSREGSRE', 'OPZIONI', '.', 'Contr_fido_insol', 'S')")
        Dim oPos As CLEREGSRE = b.Comanda()
        oPos.dttEt.Rows(0)("et_conto") = 2002
        ' A blocked customer is refused and the header falls back to customer 1000.
        Assert.Equal(1000, CInt(oPos.dttEt.Rows(0)("et_conto")))
        Assert.True(b.Messaggio("blocco fisso"))
        oPos.dttEt.Rows(0)("et_conto") = 2003
        Assert.Equal(2003, CInt(oPos.dttEt.Rows(0)("et_conto")))
        ' An over-limit customer is kept but warned, and bEraBloccato is set.
        Assert.True(b.Messaggio("supera il fido di 100") AndAlso oPos.bEraBloccato)
    End Sub

    <Fact>
    Public Sub TipoDocumentoConSerieETipoBolla()
        ' The series row is keyed on the @p0 parameter of Banco. CLITIPBF gives customer 1000
        ' document type 2 for kind B.
        Dim b As New Banco("INSERT INTO SERIEPC (codditt, sp_codrepc, sp_tipork, sp_serie) VALUES ('DEMO', @p0, 'B', 'B');" & _
                           "INSERT INTO TABTPBF (codditt, tb_codtpbf, tb_destpbf) VALUES ('DEMO', 2, 'DDT');" & _
                           "INSERT INTO CLITIPBF (codditt, tkt_conto, tkt_tipork, tkt_tipobf) VALUES ('DEMO', 1000, 'B', 2)")
        Dim oPos As CLEREGSRE = b.Comanda()
        oPos.dttEt.Rows(0)("et_tipork") = "B"
        ' Switching the document kind to B brings in series B and the customer's document type 2.
        Assert.Equal("B", oPos.dttEt.Rows(0)("et_serie").ToString)
        Assert.Equal(2, CInt(oPos.dttEt.Rows(0)("et_tipobf")))
        oPos.dttEt.Rows(0)("et_tipobf") = 99
        ' An unknown document type 99 is refused and 2 stays.
        Assert.Equal(2, CInt(oPos.dttEt.Rows(0)("et_tipobf")))
        Assert.True(b.Messaggio("Tipo bolla/fattura 99 non corretto"))
    End Sub

    <Fact>
    Public Sub DataPrimaDellAperturaCassa()
        ' A till opening dated today exists. LimitaModificaDataDocumento 'P' puts moving the
        ' document date before it behind a password.
        Dim b As New Banco("INSERT INTO MOVCASSA (codditt, mc_codrepc, mc_causale, mc_datmov) VALUES ('DEMO', @p0, 'A', date('now', 'localtime'));" & _
                           "INSERT INTO SETTINGS (st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES ('BSREGSRE', 'OPZIONI', '.', 'LimitaModificaDataDocumento', 'P')")
        Dim oPos As CLEREGSRE = b.Comanda()
        AddHandler oPos.RemoteEvent, AddressOf Password
        oPos.dttEt.Rows(0)("et_datcom") = Today.AddDays(-1)
        ' Without a password set on the object, any answer is wrong, so the date stays today and
        ' two messages appear.
        Assert.Equal(Today, CDate(oPos.dttEt.Rows(0)("et_datcom")))
        Assert.True(b.Messaggio("Password errata") AndAlso b.Messaggio("Impossibile modificare la data"))
        oPos.strBloccoDataDocumentiPwd = "segreta"
        oPos.dttEt.Rows(0)("et_datcom") = Today.AddDays(-1)
        ' Once the password is set, yesterday is accepted, and the payment date follows it.
        Assert.Equal(Today.AddDays(-1), CDate(oPos.dttEt.Rows(0)("et_datapag")))
        oPos.strBloccoDataDocumenti = "S"
        oPos.dttEt.Rows(0)("et_datcom") = Today.AddDays(-2)
        ' With strBloccoDataDocumenti "S", two days back is refused and the date stays at
        ' yesterday.
        Assert.Equal(Today.AddDays(-1), CDate(oPos.dttEt.Rows(0)("et_datcom")))
    End Sub

    ''' <summary>Answers the password question: "segreta" the first time it is asked, then nothing.</summary>
    Private Sub Password(ByVal sender As Object, ByRef e As NTSEventArgs)
        If e.TipoEvento <> "INPUTPWD" Then Return
        ' nDomande is an instance field, and xUnit builds a new instance for each test, so
        ' counting starts at zero in each test.
        nDomande += 1
        ' Odd-numbered questions get "segreta" and even-numbered ones get an empty answer.
        e.RetValue = If(nDomande Mod 2 = 1, "segreta", "")
    End Sub
    Private nDomande As Integer

    <Fact>
    Public Sub CodiciDiTestataConDescrizione()
        Dim b As New Banco("INSERT INTO ABI (codditt, ab_abi, ab_descr) VALUES ('DEMO', 3069, 'Banca Uno');" & _
                           "INSERT INTO CAB (codditt, cb_abi, cb_cab, cb_descr) VALUES ('DEMO', 3069, 1600, 'Filiale di Milano')")
        Dim oPos As CLEREGSRE = b.Comanda()
        With oPos.dttEt.Rows(0)
            .Item("et_abi") = 3069
            .Item("et_cab") = 1600
            ' ABI and CAB codes fill the two bank description fields.
            Assert.Equal("Banca Uno", .Item("et_banc1").ToString)
            Assert.Equal("Filiale di Milano", .Item("et_banc2").ToString)
            .Item("et_cab") = 1700
            .Item("et_codagen") = 9
            .Item("et_pagato2valu") = 99
            ' A CAB unknown for ABI 3069 is refused and 1600 stays. An unknown agent and an
            ' unknown currency are reset to 0.
            Assert.Equal(1600, CInt(.Item("et_cab")))
            Assert.Equal(0, CInt(.Item("et_codagen")))
            Assert.Equal(0, CInt(.Item("et_pagato2valu")))
        End With
        Assert.True(b.Messaggio("Codice CAB 1700 non corretto") AndAlso b.Messaggio("Codice agente 9 non corretto"))
    End Sub

    <Fact>
    Public Sub PagamentiUnoEDue()
        ' Payments 5 and 6 are of type T, payment 7 of type blank. Payment 3 gets a 5% payment
        ' discount and collection costs of 2.
        Dim b As New Banco("INSERT INTO TABPAGA (codditt, tb_codpaga, tb_tipincecr, tb_numrate) VALUES ('DEMO', 5, 'T', 1), ('DEMO', 6, 'T', 1), ('DEMO', 7, ' ', 1);" & _
                           "UPDATE TABPAGA SET tb_scopaga = 5, tb_speinca = 2 WHERE tb_codpaga = 3")
        Dim oPos As CLEREGSRE = b.Comanda()
        With oPos.dttEt.Rows(0)
            .Item("et_codpaga") = 3
            ' The payment's discount percent is copied into the header.
            Assert.Equal(5D, CDec(.Item("et_scopag")))
            .Item("et_pagato") = 10
            ' With no lines on the ticket, no collection costs are charged.
            Assert.Equal(0D, CDec(.Item("et_speinc")))
            .Item("et_codpaga") = 0
            Assert.Equal(0D, CDec(.Item("et_scopag")))
            .Item("et_pagato") = 10
            .Item("et_codpaga2") = 5
            Assert.Equal(10D, CDec(.Item("et_pagato")))
            .Item("et_codpaga") = 6
            ' Payment 6 is refused as the first payment while payment 5 is the second, and is
            ' reset to 0.
            Assert.Equal(0, CInt(.Item("et_codpaga")))
            .Item("et_codpaga") = 3
            .Item("et_codpaga2") = 0
            .Item("et_codpaga2") = 7
            ' Payment 7 is refused as the second payment beside payment 3.
            Assert.Equal(0, CInt(.Item("et_codpaga2")))
        End With
        ' None of these refusals may raise an internal error message from the class.
        Assert.DoesNotContain(b.Messaggi, Function(m) m.Message.StartsWith("CLEREGSRE"))
    End Sub

    <Fact>
    Public Sub SpeseDiIncassoSoloConMerce()
        ' Payment 3 charges collection costs of 2, and customer 1000 is flagged to pay them.
        Dim b As New Banco("UPDATE TABPAGA SET tb_speinca = 2 WHERE tb_codpaga = 3;UPDATE ANAGRA SET an_spinc = 'S' WHERE an_conto = 1000")
        Dim oPos As CLEREGSRE = b.Comanda()
        b.Riga("PENNA", 1)("ec_prezzo") = 0
        oPos.dttEt.Rows(0)("et_codpaga") = 3
        ' A goods line priced 0 is enough for the costs of 2 to be charged, while the document
        ' total stays 0.
        Assert.Equal({2D, 0D}, {CDec(oPos.dttEt.Rows(0)("et_speinc")), CDec(oPos.dttEt.Rows(0)("et_totdoc"))})
    End Sub

    <Fact>
    Public Sub ValoreDiTestataSuTutteLeRigheTranneIlSubtotale()
        Dim b As New Banco("INSERT INTO TABMAGA (codditt, tb_codmaga, tb_desmaga, tb_codstab) VALUES ('DEMO', 2, 'Retro', 1)")
        Dim oPos As CLEREGSRE = b.Comanda()
        b.Riga("PENNA", 2)
        b.Riga("CAFFE")
        oPos.Subtotale()
        ' A new warehouse on the header is pushed to the goods lines only: the subtotal line D
        ' keeps warehouse 1.
        oPos.dttEt.Rows(0)("et_magaz") = 2
        Assert.Equal({"PENNA 2", "CAFFE 2", "D 1"}, oPos.dttEc.Rows.Cast(Of DataRow).Select(Function(x) x("ec_codart").ToString & " " & x("ec_magaz").ToString).ToArray)
    End Sub

    <Fact>
    Public Sub TotaliConDueAliquoteESpese()
        Dim b As New Banco
        Dim oPos As CLEREGSRE = b.Comanda()
        b.Riga("PENNA", 2)
        b.Riga("CAFFE")
        oPos.dttEt.Rows(0)("et_speacc") = 1
        ' PENNA, 2 × 1 at 22%, gives a taxable 2 and tax 0.44. CAFFE, 3 at 10%, plus extra costs
        ' of 1 gives a taxable 4 and tax 0.4. The 10% rate fills slot 1. The total is 4 + 0.4 + 2
        ' + 0.44 = 6.84, while goods are 2 + 3 = 5.
        Assert.True(oPos.CalcolaTotali())
        With oPos.dttEt.Rows(0)
            Assert.Equal({10D, 4D, 0.4D, 22D, 2D, 0.44D, 0D}, {CDec(.Item("et_codiva_1")), CDec(.Item("et_imponib_1")), CDec(.Item("et_imposta_1")), _
                                                          CDec(.Item("et_codiva_2")), CDec(.Item("et_imponib_2")), CDec(.Item("et_imposta_2")), CDec(.Item("et_codiva_3"))})
            Assert.Equal({5D, 6.84D, 6.84D}, {CDec(.Item("et_totmerce")), CDec(.Item("et_totdoc")), CDec(.Item("xx_dapagare"))})
        End With
    End Sub

    <Fact>
    Public Sub ScontiDiTestataSuOgniRiga()
        Dim b As New Banco
        Dim oPos As CLEREGSRE = b.Comanda()
        b.Riga("PENNA", 2)
        b.Riga("CAFFE")
        oPos.dttEt.Rows(0)("et_scont1") = 10
        ' A 10% header discount is applied to each line: 2 → 1.8 and 3 → 2.7.
        Assert.Equal({1.8D, 2.7D}, oPos.dttEc.Rows.Cast(Of DataRow).Select(Function(x) CDec(x("ec_valore"))).ToArray)
        oPos.dttEt.Rows(0)("et_scopag") = 50
        ' A 50% payment discount halves each line again.
        Assert.Equal({0.9D, 1.35D}, oPos.dttEc.Rows.Cast(Of DataRow).Select(Function(x) CDec(x("ec_valore"))).ToArray)
        ' Tax is rounded per rate: 0.9 × 0.22 = 0.198 gives 0.20, and 1.35 × 0.10 = 0.135 gives
        ' 0.14, so 0.9 + 0.20 + 1.35 + 0.14 = 2.59.
        Assert.Equal(2.59D, CDec(oPos.dttEt.Rows(0)("et_totdoc")))
    End Sub

    <Fact>
    Public Sub PagatoInValutaAbbuonoEResto()
        Dim b As New Banco("INSERT INTO TABVALU (codditt, tb_codvalu, tb_nomvalu) VALUES ('DEMO', 2, 'Dollaro')")
        Dim oPos As CLEREGSRE = b.Comanda()
        b.Riga("PENNA", 2)
        b.Riga("CAFFE")
        With oPos.dttEt.Rows(0)
            .Item("et_pagato2valu") = 2
            .Item("et_pagato2cambio") = 0.5D
            .Item("et_pagato2v") = 20
            ' 20 dollars at a rate of 0.5 is 10. The change is 10 − 5.74 = 4.26, where 5.74 = 2.44
            ' + 3.30.
            Assert.Equal({10D, 4.26D}, {CDec(.Item("et_pagato2")), CDec(.Item("et_resto"))})
            .Item("et_abbuono") = 0.74D
            ' An allowance of 0.74 leaves 5 to pay, so the change becomes 10 − 5 = 5.
            Assert.Equal({5D, 5D}, {CDec(.Item("xx_dapagare")), CDec(.Item("et_resto"))})
        End With
    End Sub

    <Fact>
    Public Sub ContantiOltreLaSoglia()
        Dim b As New Banco("INSERT INTO SETTINGS (st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES ('BSREGSRE', 'OPZIONI', '.', 'SogliaMaxContanti', '5')")
        Dim oPos As CLEREGSRE = b.Comanda()
        b.Riga("PENNA", 2)
        b.Riga("CAFFE")
        oPos.dttEt.Rows(0)("et_codpaga2") = 2
        oPos.dttEt.Rows(0)("et_codpaga") = 1
        ' After the second payment is set, choosing payment 1 takes the whole 5.74. That exceeds
        ' the cash limit of 5, so an info message is shown.
        Assert.Equal(5.74D, CDec(oPos.dttEt.Rows(0)("et_pagato")))
        Assert.Contains(b.Messaggi, Function(m) m.TipoEvento = "MSG_INFO" AndAlso m.Message.Contains("soglia massima consentita di 5"))
    End Sub

    <Fact>
    Public Sub RateDelPagamentoInDueScadenze()
        Dim b As New Banco
        Dim oPos As CLEREGSRE = b.Comanda()
        b.Riga("PENNA", 3)
        b.Riga("CAFFE")
        ' Customer 2001 brings in payment 3 with two instalments, at 30 and 60 days.
        oPos.dttEt.Rows(0)("et_conto") = 2001
        Assert.True(oPos.ApriScadenze())
        With oPos.dttEt.Rows(0)
            ' The two instalments add up to the document total, and the third is left empty.
            Assert.Equal(CDec(.Item("et_totdoc")), CDec(.Item("et_impsca_1")) + CDec(.Item("et_impsca_2")))
            Assert.Equal({Today.AddDays(30), Today.AddDays(60)}, {CDate(.Item("et_datsca_1")), CDate(.Item("et_datsca_2"))})
            Assert.Equal({"3", "3", "0"}, {.Item("et_tippaga_1").ToString, .Item("et_tippaga_2").ToString, .Item("et_tippaga_3").ToString})
            b.Esegui("UPDATE TABTPBF SET tb_splitpay = 'S'")
            ' With split payment on for the document type, the instalments are recomputed to add
            ' up to the taxable total only.
            Assert.True(oPos.CalcolaScadenzeStandard())
            Assert.Equal(CDec(.Item("xx_totimpon")), CDec(.Item("et_impsca_1")) + CDec(.Item("et_impsca_2")))
        End With
    End Sub

    <Fact>
    Public Sub SubtotaleERimozione()
        Dim b As New Banco
        Dim oPos As CLEREGSRE = b.Comanda()
        b.Riga("PENNA", 2)
        b.Riga("CAFFE")
        oPos.CalcolaTotali()
        oPos.Subtotale()
        Dim r As DataRow = oPos.dttEc.Rows(2)
        ' The subtotal line is article D, priced at the net goods total 2 + 3 = 5, and it is not
        ' counted again in the 5.74 total.
        Assert.Equal({"D", "Subtotale", "5.00"}, {r("ec_codart").ToString, r("ec_descr").ToString, CDec(r("ec_prezzo")).ToString("0.00", Globalization.CultureInfo.InvariantCulture)})
        Assert.Equal(5.74D, CDec(oPos.dttEt.Rows(0)("et_totdoc")))
        oPos.CancellaSubTotale(1)
        ' Removing the subtotal leaves only the two goods lines.
        Assert.Equal(2, oPos.dttEc.Rows.Count)
    End Sub

    <Fact>
    Public Sub RettificaDelTotale()
        Dim b As New Banco("INSERT INTO TABCOVE (codditt, tb_codcove, tb_descove) VALUES ('DEMO', 4010, 'Vendite');UPDATE ARTICO SET ar_controp = 4010")
        Dim oPos As CLEREGSRE = b.Comanda()
        b.Riga("PENNA", 2)
        b.Riga("CAFFE")
        ' The total is forced to 5 from 5.74. Article counter-account 4010 is set on every article
        ' before the call.
        Assert.True(oPos.RettificaTotdoc(5))
        Assert.Equal(5D, CDec(oPos.dttEt.Rows(0)("et_totdoc")))
    End Sub

    <Fact>
    Public Sub ComandaSalvataRiapertaCercataECancellata()
        Dim b As New Banco
        Dim oPos As CLEREGSRE = b.Comanda()
        b.Riga("PENNA", 2)
        b.Riga("CAFFE")
        oPos.dttEt.Rows(0)("et_conto") = 2001
        ' Order 1 is saved for customer 2001, then a new empty order 2 is opened on the same
        ' DataSet and saved.
        Assert.True(oPos.SalvaComanda("S"))
        oPos.NuovaComanda("DEMO", b.ds)
        Assert.True(oPos.SalvaComanda("S"))
        Dim dtt As DataTable = Nothing
        Assert.True(oPos.CercaComande(dtt))
        Assert.Equal({1, 2}, dtt.Rows.Cast(Of DataRow).Select(Function(x) CInt(x("tc_numcom"))).ToArray)
        oPos.dttEt.Rows(0)("et_conto") = 2001
        ' With customer 2001 on the header, the search lists only that customer's order, with the
        ' customer name.
        oPos.CercaComande(dtt)
        Assert.Equal("1 Rossi SpA", dtt.Rows(0)("tc_numcom").ToString & " " & dtt.Rows(0)("an_descr1").ToString)
        Assert.Equal(1, dtt.Rows.Count)

        ' Reopening order 1 brings back its customer and both lines.
        oPos.ApriDocu(" ", 0, " ", 1, b.ds)
        Assert.Equal({1, 2001}, {CInt(oPos.dttEt.Rows(0)("et_numcom")), CInt(oPos.dttEt.Rows(0)("et_conto"))})
        Assert.Equal({"PENNA 2.00", "CAFFE 3.00"}, oPos.dttEc.Rows.Cast(Of DataRow).Select(Function(x) x("ec_codart").ToString & " " & _
                     CDec(x("ec_valore")).ToString("0.00", Globalization.CultureInfo.InvariantCulture)).ToArray)
        oPos.dttEt.Rows(0)("et_scont1") = 5
        ' Any header change is reported by bHasChanges.
        Assert.True(oPos.bHasChanges)
        Assert.True(oPos.CancellaComanda())
        Assert.Equal(0, CInt(b.Leggi("SELECT COUNT(*) FROM MOVCOM").Rows(0)(0)))
        ' Deleting the reopened order removes its lines. Order 2, which has none, keeps the one
        ' remaining TESTCOM row.
        Assert.Equal(1, CInt(b.Leggi("SELECT COUNT(*) FROM TESTCOM").Rows(0)(0)))
    End Sub

End Class
