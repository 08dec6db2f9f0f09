''' <summary>J31-J35: gift cards, vouchers, prepaid cards, loyalty points and return cases.</summary>
Public Class CarteTest

    ''' <summary>
    ''' A gift-card article worth 50 (VAT 22) with cards GC1 and GC2 (GC2 sold in 2020, its credit
    ''' expired), the gift causale, article "D" and voucher BU1 worth 10 + VAT 10 issued by a credit note.
    ''' </summary>
    Private Const Carte As String = _
        "INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva, ar_flgift) VALUES ('DEMO', 'GIFT', 'Gift card', 'PZ', 22, 'S');" & _
        "INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES ('DEMO', 'D', 'Descrittivo', 'PZ', 22);" & _
        "INSERT INTO BARCODE (codditt, bc_code, bc_codart, bc_unmis) VALUES ('DEMO', 'GC1', 'GIFT', 'PZ');" & _
        "INSERT INTO BARCODE (codditt, bc_code, bc_codart, bc_unmis) VALUES ('DEMO', 'GC2', 'GIFT', 'PZ');" & _
        "INSERT INTO ARTICOGIFT (codditt, ag_codart, ag_valore, ag_dtscad) VALUES ('DEMO', 'GIFT', 50, '2099-12-31');" & _
        "INSERT INTO MOVGIFT (codditt, mg_matric, mg_codart, mg_dtmov, mg_dtscad, mg_tipork, mg_anno, mg_numdoc, mg_valore, mg_valoreivato)" & _
        " VALUES ('DEMO', 'GC2', 'GIFT', '2020-01-01', '2021-01-01', 'C', 2020, 1, 40.98, 50);" & _
        "INSERT INTO MOVGIFT (codditt, mg_matric, mg_codart, mg_dtmov, mg_dtscad, mg_tipork, mg_anno, mg_numdoc, mg_valore, mg_valoreivato)" & _
        " VALUES ('DEMO', 'BU1', 'D', '2020-01-01', '2099-12-31', 'N', 2020, 3, 10, 11);" & _
        "INSERT INTO TESTMAG (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_codiva_1) VALUES ('DEMO', 'N', 2020, ' ', 3, 10);" & _
        "INSERT INTO TABCAUM (codditt, tb_codcaum, tb_descaum) VALUES ('DEMO', 5, 'Gift card');" & _
        "INSERT INTO PERSONAL (codditt, pe_nome, val) VALUES ('DEMO', 'RetailDefGiftCaum', '5')"

    ''' <summary>Prepaid card 7 with 30 of credit, and payment 4 that takes it.</summary>
    Private Const Tessera As String = _
        "INSERT INTO RETESSERE (codditt, ret_codtes) VALUES ('DEMO', 7);" & _
        "INSERT INTO MOVGIFT (codditt, mg_codtes, mg_valore, mg_valoreivato) VALUES ('DEMO', 7, 30, 30);" & _
        "INSERT INTO TABPAGA (codditt, tb_codpaga, tb_despaga, tb_tippaga, tb_tipincecr) VALUES ('DEMO', 4, 'Tessera prepagata', 4, 'T')"

    ''' <summary>A new sale with VAT-inclusive prices.</summary>
    Private Shared Function Vendita(ByVal b As Banco) As CLEREGSRE
        ' Later sales on the same bench reuse the started entity: the start runs only while oApp
        ' is still Nothing.
        If b.oPos.oApp Is Nothing Then b.Avvia()
        Assert.True(b.oPos.NuovaComanda("DEMO", b.ds))
        ' With VAT-inclusive prices a pen costs 1.22, so 20 pens come to 24.40, 30 to 36.60 and 40
        ' to 48.80 in the tests below.
        b.oPos.dttEt.Rows(0)("et_scorpo") = "S"
        Return b.oPos
    End Function

    ''' <summary>The credit of prepaid card 7.</summary>
    Private Shared Function Credito(ByVal b As Banco) As String
        ' printf gives two fixed decimals, so the credit compares as text; the sum covers every
        ' movement of card 7, the loaded 30 plus each use or refund.
        Return b.Righe("SELECT printf('%.2f', SUM(mg_valoreivato)) FROM MOVGIFT WHERE mg_codtes = 7")
    End Function

    <Fact>
    Public Sub GiftCardVendutaAttivataESpesa()
        Dim b As New Banco(Carte)
        Dim oPos As CLEREGSRE = Vendita(b)
        ' While gift cards are being sold, reading GC1 sells the card itself: its barcode resolves
        ' to article GIFT, priced at the 50 of ARTICOGIFT.
        oPos.bInVenditaGiftCard = True
        Dim r As DataRow = b.Riga("GC1")
        Assert.Equal({"GIFT", "S", "GC1"}, {r("ec_codart"), r("xxo_gift"), r("ec_matric")})
        Assert.Equal(50D, CDec(r("ec_preziva")))
        b.Genera()
        ' Generating the sale activates the card with a MOVGIFT row of document type C, number 1,
        ' worth 50 with VAT.
        Assert.Equal("C|1|50.00", b.Righe("SELECT mg_tipork, mg_numdoc, printf('%.2f', mg_valoreivato) FROM MOVGIFT WHERE mg_matric = 'GC1'"))
        oPos.bInVenditaGiftCard = False
        Vendita(b)
        b.Riga("PENNA", 20)
        ' Now GC1 is spent: its line takes the whole 24.40 of 20 pens, since the card holds 50.
        Assert.Equal(-24.4D, CDec(b.Riga("GC1")("ec_preziva")))
        b.Genera()
        Vendita(b)
        b.Riga("PENNA", 30)
        ' The card has 50 - 24.40 = 25.60 left, less than the 36.60 of 30 pens, so it gives 25.60
        ' and 36.60 - 25.60 = 11.00 is still to pay.
        Assert.Equal(-25.6D, CDec(b.Riga("GC1")("ec_preziva")))
        Assert.Equal(11D, CDec(oPos.dttEt.Rows(0)("xx_dapagare")))
    End Sub

    <Fact>
    Public Sub GiftCardSuVenditaAPrezziNetti()
        ' GC1 is already active here, so it is spent without bInVenditaGiftCard.
        Dim b As New Banco(Carte & ";INSERT INTO MOVGIFT (codditt, mg_matric, mg_codart, mg_dtmov, mg_dtscad, mg_valore, mg_valoreivato)" & _
                           " VALUES ('DEMO', 'GC1', 'GIFT', '2020-01-01', '2099-12-31', 40.98, 50)")
        Dim oPos As CLEREGSRE = b.Comanda()
        b.Riga("PENNA", 20)
        ' Without scorpo the prices are net, so the line is -20, the net 1.00 of each of the 20
        ' pens, and nothing is left to pay.
        Assert.Equal(-20D, CDec(b.Riga("GC1")("ec_prezzo")))
        Assert.Equal(0D, CDec(oPos.dttEt.Rows(0)("xx_dapagare")))
    End Sub

    <Fact>
    Public Sub GiftCardGiaLettaOScadutaRifiutata()
        Dim b As New Banco(Carte & ";INSERT INTO MOVGIFT (codditt, mg_matric, mg_codart, mg_dtmov, mg_dtscad, mg_valore, mg_valoreivato)" & _
                           " VALUES ('DEMO', 'GC1', 'GIFT', '2020-01-01', '2099-12-31', 40.98, 50)")
        Dim oPos As CLEREGSRE = Vendita(b)
        b.Riga("PENNA", 20)
        Assert.Equal(-24.4D, CDec(b.Riga("GC1")("ec_preziva")))
        ' A second reading of GC1 in the same sale is refused, and so is GC2, whose credit has
        ' expired; refused rows come back detached, so only the pen and the first gift line stay.
        Assert.Equal(DataRowState.Detached, b.Riga("GC1").RowState)
        Assert.True(b.Messaggio("Questa Gift Card è già stata letta"))
        Assert.Equal(DataRowState.Detached, b.Riga("GC2").RowState)
        Assert.True(b.Messaggio("Credito scaduto il"))
        Assert.Equal(2, oPos.dttEc.Rows.Count)
    End Sub

    <Fact>
    Public Sub BuonoDiventaRigaDConLaSuaIva()
        Dim b As New Banco(Carte)
        Vendita(b)
        b.Riga("PENNA", 20)
        Dim r As DataRow = b.Riga("BU1")
        ' BU1 was issued by credit note 3 of TESTMAG: it becomes a line of the descriptive article
        ' D marked B, and takes VAT code 10 from that note's header instead of the article's 22.
        Assert.Equal({"D", "B", "BU1", "Buono"}, {r("ec_codart"), r("xxo_gift"), r("ec_matric"), r("ec_descr")})
        Assert.Equal(10, CInt(r("ec_codiva")))
        Assert.Equal(-11D, CDec(r("ec_preziva")))
        ' 24.40 of pens less the 11.00 voucher leaves 13.40.
        Assert.Equal(13.4D, CDec(b.oPos.dttEt.Rows(0)("xx_dapagare")))
        b.Genera()
        ' After the sale the voucher's movements sum to zero, so its whole 11 has been used.
        Assert.Equal("0.00", b.Righe("SELECT printf('%.2f', SUM(mg_valoreivato)) FROM MOVGIFT WHERE mg_matric = 'BU1'"))
    End Sub

    <Fact>
    Public Sub TesseraPrepagataLimitaIlPagamentoEVieneScalata()
        Dim b As New Banco(Tessera)
        Dim oPos As CLEREGSRE = Vendita(b)
        b.Riga("PENNA", 40)
        oPos.dttEt.Rows(0)("et_codtes") = 8
        ' A card code with no RETESSERE row is reported as soon as it is set on the header.
        Assert.True(b.Messaggio("Tessera 8 inesistente"))
        oPos.dttEt.Rows(0)("et_codtes") = 7
        Assert.Equal(30D, CDec(oPos.dttTessera.Rows(0)("xx_residuo")))
        ' Payment 4 draws on the prepaid card, so the 48.80 then typed for 40 pens is cut to the
        ' card's 30 of credit.
        oPos.dttEt.Rows(0)("et_codpaga") = 4
        oPos.dttEt.Rows(0)("et_pagato") = 48.8D
        Assert.Equal(30D, CDec(oPos.dttEt.Rows(0)("et_pagato")))
        b.Genera()
        Assert.Equal("0.00", Credito(b))
        Assert.True(oPos.ApriDocu("C", Today.Year, "", 1, b.ds))
        ' Cancelling the reopened document gives the 30 back to the card.
        Assert.True(oPos.CancellaDocumento())
        Assert.Equal("30.00", Credito(b))
    End Sub

    <Fact>
    Public Sub PuntiSalvatiColDocumentoETolti()
        Dim b As New Banco(Tessera & ";INSERT INTO TESPUNTI (codditt, tp_codtes, tp_punti) VALUES ('DEMO', 7, 20)")
        Dim oPos As CLEREGSRE = Vendita(b)
        b.Riga("PENNA", 10)
        oPos.dttEt.Rows(0)("et_codtes") = 7
        ' The points of the sale, as the promotions engine (off with this licence) or the host gives them.
        oPos.dttEt.Rows(0)("xx_totpunti") = 12
        b.Genera()
        ' The filter keeps only the sale's points row, because the card's starting 20 points carry
        ' no document number.
        Assert.Equal("7|C|1|12", b.Righe("SELECT tp_codtes, tp_tipork, tp_numdoc, tp_punti FROM TESPUNTI WHERE tp_numdoc > 0"))
        Assert.True(oPos.AggiornaPuntiEPremi(7))
        ' AggiornaPuntiEPremi brings the card's points to 20 + 12 = 32 and raises PREMIRIT with
        ' the card code.
        Assert.Equal(32, CInt(oPos.dttClie.Rows(0)("xx_punti")))
        Assert.Contains(b.Messaggi, Function(m) m.TipoEvento = "PREMIRIT" AndAlso m.Message = "7")
        Assert.True(oPos.ApriDocu("C", Today.Year, "", 1, b.ds))
        Assert.Equal(12, CInt(oPos.dttEt.Rows(0)("xx_totpunti")))
        Assert.True(oPos.CancellaDocumento())
        ' Cancelling removes the sale's 12 points and leaves the 20 the card started with.
        Assert.Equal("20", b.Righe("SELECT SUM(tp_punti) FROM TESPUNTI"))
    End Sub

    <Fact>
    Public Sub PraticaDiResoNumerataSalvataERiaperta()
        Dim b As New Banco(Tessera & ";INSERT INTO REPRATRESI (codditt, pr_progr, pr_codstab) VALUES ('DEMO', 5, 1);" & _
                           "INSERT INTO REPRATRESI (codditt, pr_progr, pr_codstab) VALUES ('DEMO', 9, 2);" & _
                           "INSERT INTO TABCAUM (codditt, tb_codcaum, tb_descaum) VALUES ('DEMO', 7, 'Reso');" & _
                           "INSERT INTO PERSONAL (codditt, pe_nome, val) VALUES ('DEMO', 'RetailDefResoCaum', '7');" & _
                           "UPDATE ANAGRA SET an_cognome = 'Rossi', an_nome = 'Anna' WHERE an_conto = 2001")
        Dim oPos As CLEREGSRE = Vendita(b)
        oPos.bReso = True
        ' In return mode a negative quantity marks the line R.
        Assert.Equal("R", b.Riga("PENNA", -2)("xxo_reso"))
        Dim p As DataRow = oPos.dsShared.Tables("REPRATRESI").NewRow
        oPos.dsShared.Tables("REPRATRESI").Rows.Add(p)
        ' The next dossier number is 6, one more than the 5 of shop 1; the 9 of shop 2 is not
        ' counted, and the saved dossier goes to shop 1.
        p("pr_progr") = oPos.DeterminaNumeroPraticaReso()
        p("pr_tiporeso") = "3"
        p("pr_totpratica") = 2.44D
        ' Choosing customer 2001 fills the dossier's surname, name and company from that
        ' customer's record.
        oPos.dttEt.Rows(0)("et_conto") = 2001
        Assert.Equal({"6", "Rossi", "Anna", "Rossi SpA"}, {p("pr_progr").ToString, p("pr_cognome"), p("pr_nome"), p("pr_ragsoc")})
        Assert.True(oPos.VerificaPraticaDiReso())
        oPos.dttEt.Rows(0)("et_codtes") = 7
        b.Genera()
        Assert.Equal("6|C|1|1|Rossi", b.Righe("SELECT pr_progr, pr_tipork, pr_numdoc, pr_codstab, pr_cognome FROM REPRATRESI WHERE pr_numdoc > 0"))
        ' The refund of 2 pens at 1.22 becomes a cash movement of 2.44 and, with card 7 on the
        ' header, raises the card's credit from 30 to 32.44.
        Assert.Equal("2.44|C|1", b.Righe("SELECT printf('%.2f', mc_importo), mc_tipork, mc_numdoc FROM MOVCASSA"))
        Assert.Equal("32.44", Credito(b))
        ' Reopening the document loads its dossier back into dsShared.
        Assert.True(oPos.ApriDocu("C", Today.Year, "", 1, b.ds))
        With oPos.dsShared.Tables("REPRATRESI").Rows(0)
            Assert.Equal("6|Rossi", .Item("pr_progr").ToString & "|" & .Item("pr_cognome").ToString)
        End With
    End Sub

End Class
