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

    Private Shared Function Messaggio(ByVal b As Banco, ByVal strInizio As String) As Boolean
        Return b.Messaggi.Any(Function(m) m.Message.StartsWith(strInizio))
    End Function

    ''' <summary>A new sale with VAT-inclusive prices.</summary>
    Private Shared Function Vendita(ByVal b As Banco) As CLEREGSRE
        If b.oPos.oApp Is Nothing Then b.Avvia()
        Assert.True(b.oPos.NuovaComanda("DEMO", b.ds))
        b.oPos.dttEt.Rows(0)("et_scorpo") = "S"
        Return b.oPos
    End Function

    <Fact>
    Public Sub GiftCardGiaLettaOScadutaRifiutata()
        Dim b As New Banco(Carte & ";INSERT INTO MOVGIFT (codditt, mg_matric, mg_codart, mg_dtmov, mg_dtscad, mg_valore, mg_valoreivato)" & _
                           " VALUES ('DEMO', 'GC1', 'GIFT', '2020-01-01', '2099-12-31', 40.98, 50)")
        Dim oPos As CLEREGSRE = Vendita(b)
        b.Riga("PENNA", 20)
        Assert.Equal(-24.4D, CDec(b.Riga("GC1")("ec_preziva")))
        Assert.Equal(DataRowState.Detached, b.Riga("GC1").RowState)
        Assert.True(Messaggio(b, "Questa Gift Card è già stata letta"))
        Assert.Equal(DataRowState.Detached, b.Riga("GC2").RowState)
        Assert.True(Messaggio(b, "Credito scaduto il"))
        Assert.Equal(2, oPos.dttEc.Rows.Count)
    End Sub

    <Fact>
    Public Sub BuonoDiventaRigaDConLaSuaIva()
        Dim b As New Banco(Carte)
        Vendita(b)
        b.Riga("PENNA", 20)
        Dim r As DataRow = b.Riga("BU1")
        Assert.Equal({"D", "B", "BU1", "Buono"}, {r("ec_codart"), r("xxo_gift"), r("ec_matric"), r("ec_descr")})
        Assert.Equal(10, CInt(r("ec_codiva")))
        Assert.Equal(-11D, CDec(r("ec_preziva")))
        Assert.Equal(13.4D, CDec(b.oPos.dttEt.Rows(0)("xx_dapagare")))
    End Sub

End Class
