''' <summary>J1-J3: the start for this workstation, the register options, a new ticket.</summary>
Public Class AvvioTest

    <Fact>
    Public Sub InitTrovaPostazioneRepartoNegozio()
        ' Avvia runs Init and the option readers as the host does; the demo rows must tie this
        ' machine's name to department 1 and to its shop 'Negozio centro'.
        Dim b As New Banco
        Dim oPos As CLEREGSRE = b.Avvia()
        Assert.Equal(Environment.MachineName, oPos.strNomePc)
        Assert.Equal(1, CInt(oPos.dttReparto.Rows(0)("tb_codrere")))
        Assert.Equal("Negozio centro", oPos.dttNegozio.Rows(0)("tb_desstab").ToString)
    End Sub

    <Fact>
    Public Sub InitRepartoMancanteSegnalato()
        ' Department 9 has no row, so both tables stay empty and 'Reparto non valido' is raised;
        ' Avvia ignores Init's result, so the tables can still be read.
        Dim b As New Banco("UPDATE TABREPC SET tb_codrere = 9")
        Dim oPos As CLEREGSRE = b.Avvia()
        Assert.Equal(0, oPos.dttReparto.Rows.Count)
        Assert.Equal(0, oPos.dttNegozio.Rows.Count)
        Assert.Contains(b.Messaggi, Function(m) m.Message.StartsWith("Reparto non valido"))
    End Sub

    <Fact>
    Public Sub OpzioniRegistroDaSettings()
        ' Written with a dot under the it-IT culture, the value must still read as 999.5; the
        ' barcode marker has no setting and keeps GPVC.
        Dim b As New Banco("INSERT INTO SETTINGS (st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES ('BSREGSRE', 'OPZIONI', '.', 'SogliaMaxContanti', '999.5')")
        Dim oPos As CLEREGSRE = b.Avvia()
        Assert.Equal(999.5D, oPos.dMaxContanti)
        Assert.Equal("GPVC", oPos.strMarcatoreBarcodeComande)
    End Sub

    <Fact>
    Public Sub NuovaComandaNumeraEIntesta()
        Dim b As New Banco
        Dim oPos As CLEREGSRE = b.Comanda()
        With oPos.dttEt.Rows(0)
            Assert.Equal(1, CInt(.Item("et_numcom")))
            Assert.Equal(1000, CInt(.Item("et_conto")))
            Assert.Equal(Environment.MachineName, .Item("et_codrepc").ToString)
            Assert.Equal(1, CInt(.Item("et_codpaga2")))
            Assert.Equal(1, CInt(.Item("et_magaz")))
        End With
        Assert.Equal(1, CInt(b.Leggi("SELECT nu_numero FROM NUMERAZ WHERE nu_tipo = 'RE'").Rows(0)(0)))
        ' The next ticket on the same DataSet takes number 2.
        Assert.True(oPos.NuovaComanda("DEMO", b.ds))
        Assert.Equal(2, CInt(oPos.dttEt.Rows(0)("et_numcom")))
    End Sub

End Class
