''' <summary>J4, J14, J15, J17-J22: customer, header, payments, totals, instalments and the ticket.</summary>
Public Class TestataTest

    Private Function Msg(ByVal b As Banco, ByVal strTesto As String) As Boolean
        Return b.Messaggi.Any(Function(m) m.Message.Contains(strTesto))
    End Function

    <Fact>
    Public Sub ClienteRiportaDatiListinoEPagamento()
        Dim b As New Banco("UPDATE ANAGRA SET an_listino = 2 WHERE an_conto = 2001")
        Dim oPos As CLEREGSRE = b.Comanda()
        With oPos.dttEt.Rows(0)
            .Item("et_conto") = 2001
            Assert.Equal(3, CInt(.Item("et_codpaga")))
            Assert.Equal("Ricevuta bancaria 30-60 gg", .Item("xx_codpaga").ToString)
            Assert.Equal("Mario Bianchi", .Item("xx_codagen").ToString)
            Assert.Equal("Corriere espresso", .Item("xx_vettor").ToString)
            Assert.Equal("F", .Item("et_porto").ToString)
            Assert.Equal(2, CInt(.Item("et_listino")))
        End With
    End Sub

    <Fact>
    Public Sub ClienteBloccatoOFuoriFido()
        Dim b As New Banco("INSERT INTO ANAGRA (codditt, an_conto, an_blocco) VALUES ('DEMO', 2002, 'B');" & _
                           "INSERT INTO ANAGRA (codditt, an_conto, an_fido) VALUES ('DEMO', 2003, 100);" & _
                           "INSERT INTO TESTMAG (codditt, tm_tipork, tm_conto, tm_totdoc) VALUES ('DEMO', 'A', 2003, 150);" & _
                           "INSERT INTO SETTINGS (st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES ('BSREGSRE', 'OPZIONI', '.', 'Contr_fido_insol', 'S')")
        Dim oPos As CLEREGSRE = b.Comanda()
        oPos.dttEt.Rows(0)("et_conto") = 2002
        Assert.Equal(1000, CInt(oPos.dttEt.Rows(0)("et_conto")))
        Assert.True(Msg(b, "blocco fisso"))
        oPos.dttEt.Rows(0)("et_conto") = 2003
        Assert.Equal(2003, CInt(oPos.dttEt.Rows(0)("et_conto")))
        Assert.True(Msg(b, "supera il fido di 100") AndAlso oPos.bEraBloccato)
    End Sub

    <Fact>
    Public Sub TipoDocumentoConSerieETipoBolla()
        Dim b As New Banco("INSERT INTO SERIEPC (codditt, sp_codrepc, sp_tipork, sp_serie) VALUES ('DEMO', @p0, 'B', 'B');" & _
                           "INSERT INTO TABTPBF (codditt, tb_codtpbf, tb_destpbf) VALUES ('DEMO', 2, 'DDT');" & _
                           "INSERT INTO CLITIPBF (codditt, tkt_conto, tkt_tipork, tkt_tipobf) VALUES ('DEMO', 1000, 'B', 2)")
        Dim oPos As CLEREGSRE = b.Comanda()
        oPos.dttEt.Rows(0)("et_tipork") = "B"
        Assert.Equal("B", oPos.dttEt.Rows(0)("et_serie").ToString)
        Assert.Equal(2, CInt(oPos.dttEt.Rows(0)("et_tipobf")))
        oPos.dttEt.Rows(0)("et_tipobf") = 99
        Assert.Equal(2, CInt(oPos.dttEt.Rows(0)("et_tipobf")))
        Assert.True(Msg(b, "Tipo bolla/fattura 99 non corretto"))
    End Sub

    <Fact>
    Public Sub DataPrimaDellAperturaCassa()
        Dim b As New Banco("INSERT INTO MOVCASSA (codditt, mc_codrepc, mc_causale, mc_datmov) VALUES ('DEMO', @p0, 'A', date('now', 'localtime'));" & _
                           "INSERT INTO SETTINGS (st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES ('BSREGSRE', 'OPZIONI', '.', 'LimitaModificaDataDocumento', 'P')")
        Dim oPos As CLEREGSRE = b.Comanda()
        AddHandler oPos.RemoteEvent, AddressOf Password
        oPos.dttEt.Rows(0)("et_datcom") = Today.AddDays(-1)
        Assert.Equal(Today, CDate(oPos.dttEt.Rows(0)("et_datcom")))
        Assert.True(Msg(b, "Password errata") AndAlso Msg(b, "Impossibile modificare la data"))
        oPos.strBloccoDataDocumentiPwd = "segreta"
        oPos.dttEt.Rows(0)("et_datcom") = Today.AddDays(-1)
        Assert.Equal(Today.AddDays(-1), CDate(oPos.dttEt.Rows(0)("et_datapag")))
        oPos.strBloccoDataDocumenti = "S"
        oPos.dttEt.Rows(0)("et_datcom") = Today.AddDays(-2)
        Assert.Equal(Today.AddDays(-1), CDate(oPos.dttEt.Rows(0)("et_datcom")))
    End Sub

    ''' <summary>Answers the password question: "segreta" the first time it is asked, then nothing.</summary>
    Private Sub Password(ByVal sender As Object, ByRef e As NTSEventArgs)
        If e.TipoEvento <> "INPUTPWD" Then Return
        nDomande += 1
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
            Assert.Equal("Banca Uno", .Item("et_banc1").ToString)
            Assert.Equal("Filiale di Milano", .Item("et_banc2").ToString)
            .Item("et_cab") = 1700
            .Item("et_codagen") = 9
            .Item("et_pagato2valu") = 99
            Assert.Equal(1600, CInt(.Item("et_cab")))
            Assert.Equal(0, CInt(.Item("et_codagen")))
            Assert.Equal(0, CInt(.Item("et_pagato2valu")))
        End With
        Assert.True(Msg(b, "Codice CAB 1700 non corretto") AndAlso Msg(b, "Codice agente 9 non corretto"))
    End Sub

    <Fact>
    Public Sub PagamentiUnoEDue()
        Dim b As New Banco("INSERT INTO TABPAGA (codditt, tb_codpaga, tb_tipincecr, tb_numrate) VALUES ('DEMO', 5, 'T', 1), ('DEMO', 6, 'T', 1), ('DEMO', 7, ' ', 1);" & _
                           "UPDATE TABPAGA SET tb_scopaga = 5, tb_speinca = 2 WHERE tb_codpaga = 3")
        Dim oPos As CLEREGSRE = b.Comanda()
        With oPos.dttEt.Rows(0)
            .Item("et_codpaga") = 3
            Assert.Equal(5D, CDec(.Item("et_scopag")))
            .Item("et_pagato") = 10
            Assert.Equal(0D, CDec(.Item("et_speinc")))
            .Item("et_codpaga") = 0
            Assert.Equal(0D, CDec(.Item("et_scopag")))
            .Item("et_pagato") = 10
            .Item("et_codpaga2") = 5
            Assert.Equal(10D, CDec(.Item("et_pagato")))
            .Item("et_codpaga") = 6
            Assert.Equal(0, CInt(.Item("et_codpaga")))
            .Item("et_codpaga") = 3
            .Item("et_codpaga2") = 0
            .Item("et_codpaga2") = 7
            Assert.Equal(0, CInt(.Item("et_codpaga2")))
        End With
        Assert.DoesNotContain(b.Messaggi, Function(m) m.Message.StartsWith("CLEREGSRE"))
    End Sub

End Class
