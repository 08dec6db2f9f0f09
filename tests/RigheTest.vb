''' <summary>J6-J13, J16, J42: lines entered as the host screen enters them, their prices, conditions, checks and save.</summary>
Public Class RigheTest

    ''' <summary>
    ''' Builds one SETTINGS insert for the setup script. When strProg is "OPZIONI" the section is
    ''' '.', otherwise the section is 'OPZIONI', and the subsection is always '.'. The text is
    ''' compared exactly, so "Bsregsre" and "BSREGSRE" both take the second branch.
    ''' </summary>
    Private Shared Function Opz(ByVal strProg As String, ByVal strChiave As String, ByVal strValore As String) As String
        Return "INSERT INTO SETTINGS (st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES ('" & strProg & "', " & _
               If(strProg = "OPZIONI", "'.'", "'OPZIONI'") & ", '.', '" & strChiave & "', '" & strValore & "');"
    End Function

    ''' <summary>
    ''' Builds a PERSONAL row for company DEMO. It is used to pass per-company values such as a
    ''' maximum discount percent or a minimum price list.
    ''' </summary>
    Private Shared Function Pers(ByVal strNome As String, ByVal strValore As String) As String
        Return "INSERT INTO PERSONAL (codditt, pe_nome, val) VALUES ('DEMO', '" & strNome & "', '" & strValore & "');"
    End Function

    ''' <summary>An article sold by the piece at VAT 22, with the columns strColonne set to strValori.</summary>
    Private Shared Function Art(ByVal strCodart As String, Optional ByVal strColonne As String = "", Optional ByVal strValori As String = "") As String
        ' strColonne and strValori are pasted straight after the fixed columns and values, so each
        ' must start with ", " and hold the same number of items, e.g. ", ar_perqta" with ", 100".
        ' The description is the code itself.
        Return "INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva" & strColonne & ") VALUES ('DEMO', '" & strCodart & "', '" & _
               strCodart & "', 'PZ', 22" & strValori & ");"
    End Function

    Private Shared Function Prezzo(ByVal strCodart As String, ByVal nListino As Integer, ByVal dPrezzo As String, Optional ByVal strColonne As String = "", _
                                   Optional ByVal strValori As String = "") As String
        ' dPrezzo is a string written into the SQL as is, so it needs a dot decimal ("0.61"). A
        ' comma would split the value into two columns.
        Return "INSERT INTO LISTINI (codditt, lc_codart, lc_listino, lc_prezzo" & strColonne & ") VALUES ('DEMO', '" & strCodart & "', " & nListino & ", " & _
               dPrezzo & strValori & ");"
    End Function

    <Fact>
    Public Sub ArticoloPerCodice()
        ' With AccorpaRighePerArticolo on, entering an article already on the ticket is expected
        ' to add to that line rather than open a new one.
        Dim b As New Banco(Opz("Bsregsre", "AccorpaRighePerArticolo", "1"))
        Dim oPos As CLEREGSRE = b.Comanda()
        Dim r As DataRow = b.Riga("PENNA", 2)
        Assert.Equal("Penna a sfera blu", r("ec_descr"))
        Assert.Equal("PZ", r("ec_unmis"))
        Assert.Equal(22, CInt(r("ec_codiva")))
        Assert.Equal(1D, CDec(r("ec_prezzo")))
        Assert.Equal(2D, CDec(r("ec_valore")))
        ' No event may arrive with both an empty type and an empty text.
        Assert.DoesNotContain(b.Messaggi, Function(m) m.TipoEvento = "" AndAlso m.Message = "")
        ' An unknown code is refused: the returned row never joins the table and the error is
        ' shown.
        Assert.Equal(DataRowState.Detached, b.Riga("NONCE").RowState)
        Assert.True(b.Messaggio("Articolo inesistente"))
        Assert.Equal(1, oPos.dttEc.Rows.Count)
        ' The lower-case "penna" is merged into the existing PENNA line, so its own row stays
        ' Detached while r goes from 2 to 3 pieces at price 1, value 3.
        Assert.Equal(DataRowState.Detached, b.Riga("penna").RowState)
        Assert.Equal({3D, 3D}, {CDec(r("ec_quant")), CDec(r("ec_valore"))})
        oPos.AggiungiArticolo("CAFFE", 3)
        ' CAFFE at 3 pieces and value 9 shows a unit price of 3, which later tests rely on.
        Assert.Equal(9D, CDec(oPos.dttEc.Rows(1)("ec_valore")))
    End Sub

    <Fact>
    Public Sub ArticoloBloccatoSoloConAutorizzazione()
        ' ar_blocco 'S' blocks the article, and RETAILAUT grants the override to user capo with
        ' password segreta. SeparatoreUtentePassword "/" is the character that splits the typed
        ' answer into user and password.
        Dim b As New Banco(Art("BLOC", ", ar_blocco", ", 'S'") & Opz("BSREGSRE", "SeparatoreUtentePassword", "/") & _
                           "INSERT INTO RETAILAUT (codditt, ra_opnome, ra_passwd, ra_pers, ra_valore) VALUES ('DEMO', 'capo', 'segreta', 'RetailBloccoArticolo', '-1')")
        Dim strRisposta As String = "capo/errata"
        ' The lambda captures the variable strRisposta, not its value, so changing it later
        ' changes what the next password question receives.
        AddHandler b.oPos.RemoteEvent, Sub(sender As Object, ByRef e As NTSEventArgs)
                                           If e.TipoEvento = "INPUTPWD" Then e.RetValue = strRisposta
                                       End Sub
        b.Comanda()
        ' A wrong password leaves the blocked line out of the ticket.
        Assert.Equal(DataRowState.Detached, b.Riga("BLOC").RowState)
        Assert.True(b.Messaggio("Autorizzazione negata"))
        strRisposta = "capo/segreta"
        ' The same code entered again now gets the right answer and the line is accepted.
        Assert.Equal("BLOC", b.Riga("BLOC")("ec_codart"))
    End Sub

    <Fact>
    Public Sub ArticoloPerBarcode()
        ' The BARCODE row with the Q run is the pattern for a variable barcode, which
        ' AbilBarcodeVariabili turns on. LATTE is managed by lot so that a GS1 label can create a
        ' lot.
        Dim b As New Banco(Opz("BSREGDOC", "AbilBarcodeVariabili", "1") & Art("LATTE", ", ar_geslotti", ", 'S'") & _
                           "INSERT INTO BARCODE (codditt, bc_code, bc_codart, bc_unmis) VALUES ('DEMO', '2001234QQQQQ0', 'CAFFE', 'PZ');" & _
                           "INSERT INTO BARCODE (codditt, bc_code, bc_codart) VALUES ('DEMO', '8000000000017', 'LATTE');" & _
                           "INSERT INTO CODARFO (codditt, caf_codarfo, caf_codart) VALUES ('DEMO', 'F-77', 'PENNA');" & _
                           "INSERT INTO UDC (codditt, mp_barcode, mp_codart, mp_quant) VALUES ('DEMO', 'UDC1', 'PENNA', 5)")
        Dim oPos As CLEREGSRE = b.Comanda()
        Assert.Equal("PENNA", b.Riga("8001234567895")("ec_codart"))
        ' The test expects quantity 1.25 to be read from the variable barcode. The value 3.75 is
        ' 1.25 × 3, the CAFFE price.
        Dim r As DataRow = b.Riga("2001234012507")
        Assert.Equal({"CAFFE", "1.25", "3.75"}, {r("ec_codart").ToString, CDec(r("ec_quant")).ToString("0.##", Globalization.CultureInfo.InvariantCulture), _
                                                 CDec(r("ec_valore")).ToString("0.##", Globalization.CultureInfo.InvariantCulture)})
        ' A supplier article code from CODARFO is also accepted as an entry code.
        Assert.Equal("PENNA", b.Riga("F-77")("ec_codart"))
        ' An EAN128 label read on the first line: its article, and its lot created and set there.
        oPos.dttEc.Rows(0)("ec_codart") = "(01)08000000000017(10)77(17)251231"
        ' Lot 77 is expected as "000000077" in the padded column and as 77 in ec_lotto.
        Assert.Equal({"LATTE", "000000077", "77"}, {oPos.dttEc.Rows(0)("ec_codart").ToString, oPos.dttEc.Rows(0)("xxo_lottox").ToString, _
                                                   oPos.dttEc.Rows(0)("ec_lotto").ToString})
        ' The lot must also have been written to ANALOTTI, not only to the row.
        Assert.Equal("000000077", b.Leggi("SELECT alo_lottox FROM ANALOTTI WHERE alo_codart = 'LATTE'").Rows(0)(0))
        ' Handling units need the RME module.
        Assert.Equal(DataRowState.Detached, b.Riga("UDC1").RowState)
    End Sub

    <Fact>
    Public Sub QuantitaDaColliEsubtotale()
        Dim b As New Banco(Art("D"))
        Dim oPos As CLEREGSRE = b.Comanda()
        Dim r As DataRow = b.Riga("CAFFE")
        ' Switching the unit to CF and entering 2 packs gives 12 pieces, i.e. 6 per pack. At the
        ' CAFFE price of 3 the value is 36.
        r("ec_unmis") = "CF"
        r("ec_colli") = 2
        Assert.Equal({12D, 36D}, {CDec(r("ec_quant")), CDec(r("ec_valore"))})
        ' The answer is set before Subtotale so that any yes/no question raised gets "NO".
        b.Risposta = "NO"
        oPos.Subtotale()
        oPos.dttEc.Rows(1)("ec_quant") = 2
        ' Rows(1) is the subtotal line, and the quantity typed on it does not stick.
        Assert.Equal(0D, CDec(oPos.dttEc.Rows(1)("ec_quant")))
        Assert.Contains(b.Messaggi, Function(m) m.TipoEvento = "MSG_YESNO" AndAlso m.Message.Contains("Subtotale"))
    End Sub

    <Fact>
    Public Sub PrezzoIvatoScontiEvalori()
        Dim b As New Banco(Art("CENTO", ", ar_perqta", ", 100") & Prezzo("CENTO", 1, "61"))
        Dim oPos As CLEREGSRE = b.Comanda()
        ' et_scorpo "S" puts the ticket in VAT-inclusive mode, so each line shows a gross price
        ' beside the net one.
        oPos.dttEt.Rows(0)("et_scorpo") = "S"
        Dim r As DataRow = b.Riga("PENNA")
        Assert.Equal({1.22D, 1D, 1.22D, 1D}, {CDec(r("ec_preziva")), CDec(r("ec_prezzo")), CDec(r("xxo_valoreiva")), CDec(r("ec_valore"))})
        ' A gross price of 24.4 at VAT 22 gives a net price of 24.4 / 1.22 = 20.
        r("ec_preziva") = 24.4D
        Assert.Equal(20D, CDec(r("ec_prezzo")))
        r("ec_scont1") = 10
        r("ec_scont2") = 5
        ' Discounts cascade: 20 × 0.90 × 0.95 = 17.1 net, and 17.1 × 1.22 = 20.862, shown as
        ' 20.86.
        Assert.Equal({17.1D, 20.86D}, {CDec(r("ec_valore")), CDec(r("xxo_valoreiva"))})
        r("ec_percvst") = 10
        ' ec_valstat is ec_percvst percent of the net line value: 10% of 17.1 = 1.71.
        Assert.Equal(1.71D, CDec(r("ec_valstat")))
        ' A price per 100 pieces.
        Dim c As DataRow = b.Riga("CENTO", 10)
        ' CENTO is priced per 100 pieces. List price 61 matches a net 50 (61 / 1.22), and 10
        ' pieces are worth 50 × 10 / 100 = 5.
        Assert.Equal({50D, 5D, 50D}, {CDec(c("ec_prezzo")), CDec(c("ec_valore")), CDec(c("xxo_prznet"))})
    End Sub

    <Fact>
    Public Sub CondizioniCommercialiNuoveEvecchie()
        ' PENNA gets a second list-1 band starting at 10 pieces, and the first band is capped at
        ' 9.999. The SCONTI row gives 10% to customer class 1 on article class 2, which is CAFFE.
        ' The provision rows give agent 1 5% on everything and agent 2 8% on PENNA. CAFFE's list
        ' price belongs to promotion type 4.
        Dim b As New Banco(Prezzo("PENNA", 1, "0.61", ", lc_daquant", ", 10") & "UPDATE LISTINI SET lc_aquant = 9.999 WHERE lc_codart = 'PENNA' AND lc_daquant = 0;" & _
                           "UPDATE ANAGRA SET an_clascon = 1;UPDATE ARTICO SET ar_clascon = 2 WHERE ar_codart = 'CAFFE';" & _
                           "INSERT INTO SCONTI (codditt, so_clscan, so_clscar, so_sconto1) VALUES ('DEMO', 1, 2, 10);" & Opz("OPZIONI", "AbilitaPrezzoUM", "1") & _
                           "CREATE TABLE IF NOT EXISTS TABCAGE (codditt VARCHAR(12) DEFAULT '', tb_codcage INT DEFAULT 0, tb_descage VARCHAR(60) DEFAULT '');" & _
                           "INSERT INTO TABCAGE (codditt, tb_codcage, tb_descage) VALUES ('DEMO', 1, 'Uno');INSERT INTO TABCAGE (codditt, tb_codcage, tb_descage) VALUES ('DEMO', 2, 'Due');" & _
                           "INSERT INTO PROVVIG (codditt, pv_codage, pv_provv) VALUES ('DEMO', 1, 5);" & _
                           "INSERT INTO PROVVIG (codditt, pv_codage, pv_codart, pv_provv) VALUES ('DEMO', 2, 'PENNA', 8);" & _
                           Opz("OPZIONI", "Abilita_Promozioni", "1") & "INSERT INTO TABTPRO (codditt, tb_codtpro, tb_destpro) VALUES ('DEMO', 4, 'Volantino');" & _
                           Prezzo("CAFFE", 1, "2.20", ", lc_codtpro", ", 4"))
        ' The LEGGPROMO question is answered with promotion type 4, matching the CAFFE price row.
        AddHandler b.oPos.RemoteEvent, Sub(sender As Object, ByRef e As NTSEventArgs)
                                           If e.TipoEvento.StartsWith("LEGGPROMO:") Then e.RetValue = "4"
                                       End Sub
        Dim oPos As CLEREGSRE = b.Comanda()
        oPos.dttEt.Rows(0)("et_codagen") = 1
        oPos.dttEt.Rows(0)("et_codagen2") = 2
        ' Every expectation in the loop must hold with both the new lookups and the old ones for
        ' price, discounts and provisions.
        For Each bVecchie As Boolean In {False, True}
            oPos.oCleComm.bUsaVecchiaCercaPrezzo = bVecchie
            oPos.oCleComm.bUsaVecchiaCercaSconti = bVecchie
            oPos.oCleComm.bUsaVecchiaCercaProvvigioni = bVecchie
            Dim r As DataRow = b.Riga("PENNA")
            Assert.Equal(1D, CDec(r("ec_prezzo")))
            r("ec_quant") = 10
            ' At 10 pieces the second band applies: 0.5 matches 0.61 / 1.22. The first agent gets
            ' the generic 5% and the second agent the PENNA-specific 8%.
            Assert.Equal({0.5D, 5D, 8D}, {CDec(r("ec_prezzo")), CDec(r("ec_provv")), CDec(r("ec_provv2"))})
            Dim c As DataRow = b.Riga("CAFFE")
            ' CAFFE's price 2 matches 2.20 / 1.10, and it carries promotion 4 and the class
            ' discount of 10.
            Assert.Equal({4, 2D, 10D}, {CInt(c("ec_codtpro")), CDec(c("ec_prezzo")), CDec(c("ec_scont1"))})
            c("ec_unmis") = "CF"
            ' With AbilitaPrezzoUM on, changing the unit to CF keeps the class discount.
            Assert.Equal(10D, CDec(c("ec_scont1")))
        Next
    End Sub

    <Fact>
    Public Sub CampiCodificatiDellaRiga()
        Dim b As New Banco("INSERT INTO TABCENA (codditt, tb_codcena, tb_descena) VALUES ('DEMO', 3, 'Centro vendite');" & _
                           "INSERT INTO TABCAUM (codditt, tb_codcaum, tb_descaum, tb_esist) VALUES ('DEMO', 5, 'Vendita', -1);" & _
                           "INSERT INTO COMMESS (codditt, co_comme, co_descr1) VALUES ('DEMO', 7, 'Fiera');" & _
                           Art("UBI", ", ar_gesubic", ", 'S'") & Opz("BSVEBOLL", "GestUbicSenzaLext", "1"))
        Dim oPos As CLEREGSRE = b.Comanda()
        Dim r As DataRow = b.Riga("PENNA")
        r("ec_codcena") = 3
        ' An unknown centre code is refused: the previous value 3 and its description remain, and
        ' an error message names 9.
        r("ec_codcena") = 9
        Assert.Equal({"3", "Centro vendite"}, {r("ec_codcena").ToString, r("xxo_codcena").ToString})
        Assert.True(b.Messaggio("Codice centro 9 non corretto"))
        r("ec_causale") = 5
        ' Choosing causale 5 copies its description and its stock sign (-1) into the row.
        Assert.Equal({"Vendita", "-1"}, {r("xxo_causale").ToString, r("xxo_esist").ToString})
        r("ec_commeca") = 7
        Assert.Equal("Fiera", r("xxo_commeca"))
        ' Setting the job order asks again for availability. The last field of the LEGGIDISP
        ' request carries the job order 7.
        Assert.Equal("LEGGIDISP:PENNA§1§0§7", b.Messaggi.Last(Function(m) m.TipoEvento.StartsWith("LEGGIDISP")).TipoEvento)
        Dim u As DataRow = b.Riga("UBI")
        ' On an article managed by location, a value made only of dashes is stored as empty, while
        ' a real location such as "A1" is kept.
        u("ec_ubicaz") = "------------"
        Assert.Equal("", u("ec_ubicaz"))
        u("ec_ubicaz") = "A1"
        Assert.Equal("A1", u("ec_ubicaz"))
    End Sub

    <Fact>
    Public Sub ComandiDelTastierino()
        Dim b As New Banco
        Dim oPos As CLEREGSRE = b.Comanda()
        ' The keypad commands are set before the code is entered so they apply to that line. The
        ' test expects 3 packs, 3 pieces and a 10% discount.
        oPos.strComandiTestierino = "3X10S"
        Dim r As DataRow = b.Riga("8009876543217")
        ' At a unit price of 3 this gives 3 × 3 × 0.90 = 8.1.
        Assert.Equal({3D, 3D, 10D, 8.1D}, {CDec(r("ec_colli")), CDec(r("ec_quant")), CDec(r("ec_scont1")), CDec(r("ec_valore"))})
    End Sub

    <Fact>
    Public Sub ControlliPrimaDelSalvataggio()
        Dim b As New Banco(Pers("RetailScontoMaxPerc", "20"))
        Dim oPos As CLEREGSRE = b.Comanda()
        Dim r As DataRow = b.Riga("PENNA")
        r("ec_scont1") = 30
        ' RetailScontoMaxPerc 20 is the ceiling, so 30% fails the pre-save check with a message,
        ' while 15% passes.
        Assert.False(oPos.CorpoTestPreSalva(oPos.dttEc, 0))
        Assert.True(b.Messaggio("Sull'articolo PENNA si sta superando lo sconto massimo consentito"))
        r("ec_scont1") = 15
        Assert.True(oPos.CorpoTestPreSalva(oPos.dttEc, 0))
        Dim nMessaggi As Integer = b.Messaggi.Count
        ' Rows.Count is one past the last index. Saving there returns False without adding any
        ' message.
        Assert.False(oPos.RecordSalva(oPos.dttEc.Rows.Count, False, Nothing))
        Assert.Equal(nMessaggi, b.Messaggi.Count)
        ' A new line not confirmed yet is undone.
        Dim n As DataRow = oPos.dttEc.NewRow
        oPos.dttEc.Rows.Add(n)
        n("ec_codart") = "CAFFE"
        ' A row added but not yet confirmed is dropped by RecordRipristina, so only the PENNA line
        ' remains.
        Assert.True(oPos.RecordRipristina(0, "ec_codart = 'CAFFE'"))
        Assert.Equal(1, oPos.dttEc.Rows.Count)
    End Sub

    <Fact>
    Public Sub PrezzoMinimoEPrezzoPerCento()
        ' List 2 is set as the minimum price list with PENNA at 0.90.
        ' TestSottoCostoRicaricaAlMinimo tells the check to raise a line to that minimum.
        Dim b As New Banco("INSERT INTO TABLIST (codditt, tb_codlist, tb_deslist) VALUES ('DEMO', 2, 'Minimo');" & Prezzo("PENNA", 2, "0.90") & _
                           Pers("RetailListPrzMin", "2") & Opz("BSREGSRE", "TestSottoCostoRicaricaAlMinimo", "1") & Pers("RetailScontoMaxPerc", "20") & _
                           Art("CENTO", ", ar_perqta", ", 100") & Prezzo("CENTO", 1, "61") & Prezzo("CENTO", 2, "40"))
        Dim oPos As CLEREGSRE = b.Comanda()
        Dim r As DataRow = b.Riga("PENNA", 2)
        r("ec_scont1") = 15
        ' A 15% discount makes 1 × 0.85 = 0.85, below the 0.90 minimum, so the check fails.
        Assert.False(oPos.CorpoTestPreSalva(oPos.dttEc, 0))
        ' After the failed check the line holds the minimum price with no discount: 2 × 0.90 =
        ' 1.8. The repeated check then passes.
        Assert.Equal({0.9D, 0D, 1.8D}, {CDec(r("ec_prezzo")), CDec(r("ec_scont1")), CDec(r("ec_valore"))})
        Assert.True(oPos.CorpoTestPreSalva(oPos.dttEc, 0))
        ' The CENTO line is expected to be accepted, not left Detached like refused lines.
        Assert.Equal(DataRowState.Unchanged, b.Riga("CENTO", 10).RowState)
    End Sub

    <Fact>
    Public Sub KitEspansoAlSalvataggio()
        ' KIT is a kit priced 6.10 on list 1. Each kit holds 3 PENNA and 1 CAFFE.
        Dim b As New Banco(Art("KIT", ", ar_tipokit", ", 'S'") & Prezzo("KIT", 1, "6.10") & _
                           "INSERT INTO ARTKIT (codditt, ak_codart, ak_riga, ak_codfigli, ak_unmis, ak_ump, ak_quant) VALUES ('DEMO', 'KIT', 1, 'PENNA', 'PZ', 'PZ', 3);" & _
                           "INSERT INTO ARTKIT (codditt, ak_codart, ak_riga, ak_codfigli, ak_unmis, ak_ump, ak_quant) VALUES ('DEMO', 'KIT', 2, 'CAFFE', 'PZ', 'PZ', 1)")
        Dim oPos As CLEREGSRE = b.Comanda()
        b.Riga("KIT", 2)
        ' The test expects two kits to expand into the parent and its components. KIT keeps 2
        ' pieces at 5 (6.10 / 1.22) with flag S and kit row 0. PENNA gets 2 × 3 = 6 pieces and
        ' CAFFE 2 × 1 = 2 pieces, each at price 0 with flag T, pointing to kit row 1.
        Assert.Equal({"KIT 2 5 S 0", "PENNA 6 0 T 1", "CAFFE 2 0 T 1"}, oPos.dttEc.Rows.Cast(Of DataRow).Select( _
                     Function(x) String.Join(" ", x("ec_codart"), CDec(x("ec_quant")).ToString("0"), CDec(x("ec_prezzo")).ToString("0"), x("ec_flkit"), x("ec_ktriga"))).ToArray)
    End Sub

    <Fact>
    Public Sub LottiScaricatiSuPiuRighe()
        ' Causale 5 lowers stock (sign -1). LATTE has lot 1 with 4 pieces, produced earlier, and
        ' lot 2 with 3 pieces, both in warehouse 1.
        Dim b As New Banco(Art("LATTE", ", ar_geslotti", ", 'S'") & "INSERT INTO TABCAUM (codditt, tb_codcaum, tb_descaum, tb_esist) VALUES ('DEMO', 5, 'Vendita', -1);" & _
                           "INSERT INTO ANALOTTI (codditt, alo_codart, alo_lotto, alo_lottox, alo_dtprod) VALUES ('DEMO', 'LATTE', 1, '000000001', '2024-01-01 00:00:00');" & _
                           "INSERT INTO ANALOTTI (codditt, alo_codart, alo_lotto, alo_lottox, alo_dtprod) VALUES ('DEMO', 'LATTE', 2, '000000002', '2024-02-01 00:00:00');" & _
                           "INSERT INTO LOTTIPRO (codditt, lp_codart, lp_magaz, lp_lotto, lp_esist) VALUES ('DEMO', 'LATTE', 1, 1, 4);" & _
                           "INSERT INTO LOTTIPRO (codditt, lp_codart, lp_magaz, lp_lotto, lp_esist) VALUES ('DEMO', 'LATTE', 1, 2, 3)")
        Dim oPos As CLEREGSRE = b.Comanda()
        Dim r As DataRow = b.Riga("LATTE")
        b.Riga("PENNA")
        r("ec_causale") = 5
        r("ec_quant") = 10
        Assert.True(oPos.CorpoTestPreSalva(oPos.dttEc, 0))
        ' 10 pieces are split over the lots in production order: 4 from lot 1 on the original
        ' line, then 3 from lot 2 and the remaining 3 without a lot on new rows 3 and 4. The PENNA
        ' line keeps row 2 between them.
        Assert.Equal({"1 LATTE 4 1", "2 PENNA 1 0", "3 LATTE 3 2", "4 LATTE 3 0"}, oPos.dttEc.Rows.Cast(Of DataRow).Select( _
                     Function(x) String.Join(" ", x("ec_riga"), x("ec_codart"), CDec(x("ec_quant")).ToString("0"), x("ec_lotto"))).ToArray)
    End Sub

    <Fact>
    Public Sub GrigliaPrezziColoriEMargine()
        Dim b As New Banco(Pers("RetailStatAltriNegozi", "0") & "INSERT INTO SCONTI (codditt, so_codart, so_sconto1) VALUES ('DEMO', 'PENNA', 10);" & _
                           Prezzo("PENNA", 3, "2") & Opz("BSREGSRE", "InterfacciaBis", "1") & Opz("BSREGSRE", "ListinoCalcoloRicaricoMargine", "1"))
        Dim oPos As CLEREGSRE = b.Comanda()
        Dim r As DataRow = b.Riga("PENNA")
        Dim ds As DataSet = Nothing
        oPos.bInDettaglioArticolo = True
        Assert.True(oPos.CompilaGrigla(r, ds))
        ' The price grid is expected to show only list 1, at the gross 1.22 with colour flag S,
        ' even though a list-3 price exists.
        Assert.Equal({"1 1.22 S"}, ds.Tables("LIST").Rows.Cast(Of DataRow).Select(Function(x) x("lc_listino").ToString & " " & _
                     CDec(x("lc_prezzo")).ToString("0.00", Globalization.CultureInfo.InvariantCulture) & " " & x("xx_colorl").ToString).ToArray)
        ' The discount grid shows the article discount as type A, at 10%.
        Assert.Equal({"A 10"}, ds.Tables("SCON").Rows.Cast(Of DataRow).Select(Function(x) x("xx_tipo").ToString & " " & CDec(x("so_sconto1")).ToString("0")).ToArray)
        ' -1 is the default back colour, meaning nothing to flag. Typing a price of 0.8 must flag
        ' both the price and the discount cells.
        Assert.Equal(-1, CInt(r("backcolor_ec_prezzo")))
        r("ec_prezzo") = 0.8D
        Assert.NotEqual(-1, CInt(r("backcolor_ec_prezzo")))
        Assert.NotEqual(-1, CInt(r("backcolor_ec_scont1")))
        ' The value 0.72 is 0.8 less the 10% article discount. The markup is expected at -28%.
        Assert.Equal({-28D, 0.72D}, {CDec(r("xxo_percricarico")), CDec(r("ec_valore"))})
        ' A discount of the customer on every article.
        b.Esegui("INSERT INTO SCONTI (codditt, so_conto, so_sconto1) VALUES ('DEMO', 1000, 5)")
        r = b.Riga("CAFFE")
        Assert.Equal(5D, CDec(r("ec_scont1")))
        Assert.True(oPos.CompilaGrigla(r, ds))
        Assert.Equal({"C S"}, ds.Tables("SCON").Rows.Cast(Of DataRow).Select(Function(x) x("xx_tipo").ToString & " " & x("xx_colors").ToString).ToArray)
    End Sub

    <Fact>
    Public Sub PromozioniFermeAllaLicenza()
        ' One percentage promotion of 10% on all articles is defined.
        Dim b As New Banco("INSERT INTO TABREPR (codditt, tb_codrepr, tb_tipopr, tb_perc, tb_fltutti) VALUES ('DEMO', 1, 'P', 10, 'S')")
        Dim oPos As CLEREGSRE = b.Comanda()
        Dim r As DataRow = b.Riga("CAFFE", 4)
        Assert.True(oPos.CaricaPromozioni())
        Assert.True(oPos.CalcolaPromozioni(True))
        ' Both promotion calls succeed, but the test expects no promotion rows and no promotion
        ' discount on the line.
        Assert.Equal({0, 0}, {oPos.dttPromo.Rows.Count, CInt(r("ec_scontp"))})
    End Sub

End Class
