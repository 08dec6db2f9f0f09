' Tests the receipt flow to the cash register. Each test builds a Banco whose register writes into
' a folder of its own. It generates or enters a sale, then checks what the entity writes there:
' the SR_DATI commands, the SR_START semaphore, a display or drawer file, or an export file. It
' also checks what it records in TESTMAGC and TESTMAG. Some tests start the Registratore program
' through mono before calling FileRegcassa, so it is already watching for the semaphore and
' answers with SR_OUT or SR_ERR plus FINESCO.
Imports System.Diagnostics

''' <summary>J28-J30: the receipt on the cash register (file, answer, non-fiscal, profile), display, drawer, POS terminal.</summary>
Public Class CassaTest

    ''' <summary>
    ''' The tests that add this row run no register program, yet they expect FileRegcassa to succeed
    ''' and number the receipt itself.
    ''' </summary>
    Private Const NO_ATTESA As String = "INSERT INTO SETTINGS (st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES ('BSREGSRE', 'OPZIONI', '.', 'MillisecondiAttesaScontrino', '0');"

    ''' <summary>A bench whose register works in a fresh folder, with the rows strSql.</summary>
    Private Shared Function Banco(ByRef strDir As String, Optional ByVal strSql As String = "") As Banco
        ' A new folder per test keeps files left by other tests, such as an old SR_OUT or
        ' SR_START, out of the checks.
        strDir = Path.Combine(Path.GetTempPath(), "cassa_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strDir)
        ' strSql follows the UPDATE after a ";" because Banco.Esegui splits the text into
        ' statements on ";".
        Return New Banco("UPDATE TABREEC SET tb_dirfile = '" & strDir & "';" & strSql)
    End Function

    ''' <summary>2 pens and a coffee at 10% off, VAT included, 10.00 paid in cash, turned into its receipt document.</summary>
    Private Shared Function Scontrino(ByVal b As Banco) As CLEREGSRE
        Dim oPos As CLEREGSRE = b.Comanda()
        oPos.dttEt.Rows(0)("et_tipobf") = 2
        b.Riga("PENNA", 2)
        ' The 10% discount is written on the row Riga returns, after that row has already been
        ' confirmed and saved.
        b.Riga("CAFFE")("ec_scont1") = 10
        oPos.dttEt.Rows(0)("et_pagato2") = 10
        Assert.True(oPos.GeneraDocumento(False), String.Join(" / ", b.Messaggi.Select(Function(m) m.Message)))
        Return oPos
    End Function

    ''' <summary>The register's program on the folder: it answers one receipt, or stops after 10 s.</summary>
    Private Shared Function Registratore(ByVal strDir As String, Optional ByVal strDati As String = "SR_DATI.TXT") As Process
        Dim strExe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Registratore.exe")
        ' The arguments are folder, data file name, semaphore SR_START.TXT and a 10-second limit,
        ' after which the program exits with code 1.
        Return Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" {2} SR_START.TXT 10", strExe, strDir, strDati)) With {.UseShellExecute = False})
    End Function

    Private Shared Function Sco(ByVal b As Banco) As DataRow
        ' Returns the receipt number, date and time saved on the first TESTMAGC row.
        Return b.Leggi("SELECT tm_numsco, tm_datsco, tm_orasco FROM TESTMAGC").Rows(0)
    End Function

    <Fact>
    Public Sub FileDelloScontrinoESemaforoNumeratoInLocale()
        Dim strDir As String = ""
        Dim b As Banco = Banco(strDir, NO_ATTESA & "UPDATE TABPEVE SET tb_ivainc = 22")
        Dim oPos As CLEREGSRE = Scontrino(b)
        ' The expected Trasporto line is 10.00 (P1000), which is 8.20 raised by the 22 set above
        ' (10.004) and rounded to the cent.
        oPos.dttEt.Rows(0)("et_speacc") = 8.2D
        Assert.True(oPos.FileRegcassa())
        Assert.Equal({"PLUD,CODE[             ],n01,P122,q2,:Penna a sfera blu       ;", _
                      "PLUD,CODE[             ],n02,P330,q1,:Caffe macinato 250 g    ;", _
                      "DISC,%10.00;", _
                      "PLUD,CODE[             ],n01,P1000,q1,:Trasporto;", _
                      "CASH,V1000;"}, File.ReadAllLines(Path.Combine(strDir, "SR_DATI.TXT")))
        Assert.Equal("START", File.ReadAllText(Path.Combine(strDir, "SR_START.TXT")))
        ' The number 1 comes from the local GV counter in NUMERAZ, not from a register answer.
        Assert.Equal({1, Today}, {CInt(Sco(b)("tm_numsco")), CDate(Sco(b)("tm_datsco"))})
        Assert.Equal(1, CInt(b.Leggi("SELECT nu_numero FROM NUMERAZ WHERE nu_tipo = 'GV'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub IlRegistratoreRispondeNumeroDataEOra()
        Dim strDir As String = ""
        ' The data file name is lowercase, but the program uppercases it before replacing SR_DATI,
        ' so its answer is still SR_OUT.TXT.
        Dim b As Banco = Banco(strDir, "UPDATE TABREEC SET tb_sanomefile = 'sr_dati.txt'")
        ' The answer to an earlier receipt is still in the folder.
        File.WriteAllText(Path.Combine(strDir, "FINESCO.TXT"), "")
        ' The stale answer carries number 99; the asserts below expect 1, so it must not be taken
        ' as this receipt's answer.
        File.WriteAllLines(Path.Combine(strDir, "SR_OUT.TXT"), {"TIME 09:00", "DATE 02/01/2024 N. 99"})
        Dim oPos As CLEREGSRE = Scontrino(b)
        Dim oReg As Process = Registratore(strDir, "sr_dati.txt")
        Assert.True(oPos.FileRegcassa())
        Assert.True(oReg.WaitForExit(10000))
        ' Substring(5) drops "TIME " and keeps hh:mm.
        Dim strOra As String = File.ReadAllLines(Path.Combine(strDir, "SR_OUT.TXT"))(0).Substring(5)
        ' tm_orasco holds the time as a decimal; for example 9.05 formats as "09.05" and becomes
        ' "09:05", to compare with the register's line.
        Assert.Equal({"1", Today.ToShortDateString, strOra}, {Sco(b)("tm_numsco").ToString, CDate(Sco(b)("tm_datsco")).ToShortDateString, _
                                                             CDec(Sco(b)("tm_orasco")).ToString("00.00", Globalization.CultureInfo.InvariantCulture).Replace(".", ":")})
        Assert.True(oPos.CheckScontrinoStampato(New DataTable))
        oPos.AggiornaFlagStampato()
        Assert.Equal("S", b.Leggi("SELECT tm_stampato FROM TESTMAG").Rows(0)(0))
        Assert.True(oPos.ApriDocu("C", Today.Year, "", CInt(oPos.dttEt.Rows(0)("et_numcom")), b.ds))
        Assert.Equal("Scontrino n°1 stampato il " & Today.ToShortDateString & " alle " & strOra, b.ds.Tables("TESTA").Rows(0)("xx_scostp"))
    End Sub

    <Fact>
    Public Sub ErroreDelRegistratoreENumeroNonSalvato()
        Dim strDir As String = ""
        ' With this setting, the data file ends with no closing command the program accepts, so it
        ' answers SR_ERR with its "chiusura" error.
        Dim b As Banco = Banco(strDir, "INSERT INTO SETTINGS (st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES ('BSREGSRE', 'OPZIONI', '.', 'PagamentoWPosC', 'CONT')")
        Dim oPos As CLEREGSRE = Scontrino(b)
        Dim oReg As Process = Registratore(strDir)
        oPos.FileRegcassa()
        Assert.True(oReg.WaitForExit(10000))
        Assert.Contains(b.Messaggi, Function(m) m.Message.StartsWith("Lo scontrino non è stato stampato a causa dell'errore:") AndAlso m.Message.Contains("chiusura"))
        ' Exactly one file matches SR_ERR.TXT_*, so the error answer stays in the folder under a
        ' suffixed name.
        Assert.Single(Directory.GetFiles(strDir, "SR_ERR.TXT_*"))
        Assert.Equal(0, CInt(Sco(b)("tm_numsco")))
        ' Printed by hand instead: the receipt gets its date, not a number.
        Assert.True(oPos.ScontrinoStampatoAMano())
        Assert.Equal({0, Today}, {CInt(Sco(b)("tm_numsco")), CDate(Sco(b)("tm_datsco"))})
    End Sub

    <Fact>
    Public Sub ScontrinoNonFiscaleNelSuoBlocco()
        Dim strDir As String = ""
        Dim b As Banco = Banco(strDir, "UPDATE TABREEC SET tb_cfgstr4 = 'B'")
        Dim oPos As CLEREGSRE = Scontrino(b)
        ' With these arguments the receipt is written as a non-fiscal block, OPNF to CLNF, which
        ' gets no number.
        Assert.True(oPos.FileRegcassa(False, True))
        Dim arRighe() As String = File.ReadAllLines(Path.Combine(strDir, "SR_DATI.TXT"))
        Assert.Equal({"OPNF;", "CLNF;"}, {arRighe.First, arRighe.Last})
        ' The BARC code is "C", the year minus 2000, then the number padded to nine digits; this
        ' block's content follows from tb_cfgstr4 = 'B'.
        Assert.Equal({"PRNT,:2 X Penna a sfera blu   ;", "PRNT,:1 X Caffe macinato 250 g;", "BARC,T3,H0,:C" & (Today.Year - 2000) & "   000000001;"}, _
                     arRighe.Where(Function(r) r.Contains(" X ") OrElse r.StartsWith("BARC")).ToArray)
        Assert.Equal(0, CInt(Sco(b)("tm_numsco")))
    End Sub

    <Fact>
    Public Sub ProfiloDiEsportazioneNellaCartella()
        Dim strDir As String = ""
        ' With these settings no SR_DATI is written; the MOVMAG rows of the document are exported
        ' to SCONTRINO.TXT, with a header row and fields split by ";".
        Dim b As Banco = Banco(strDir, NO_ATTESA & "UPDATE TABREEC SET tb_sagenfile = 'N', tb_profilo = 1, tb_tabellain = 'MOVMAG', tb_tabellaou = 'SCONTRINO'")
        Dim oPos As CLEREGSRE = Scontrino(b)
        Assert.True(oPos.FileRegcassa())
        Dim arRighe() As String = File.ReadAllLines(Path.Combine(strDir, "SCONTRINO.TXT"))
        ' The column is found by its header name, so the test does not depend on column order.
        Dim nCodart As Integer = Array.IndexOf(arRighe(0).Split(";"c), "mm_codart")
        Assert.Equal({"PENNA", "CAFFE"}, arRighe.Skip(1).Select(Function(r) r.Split(";"c)(nCodart)).ToArray)
        Assert.Equal(1, CInt(Sco(b)("tm_numsco")))
        b.Esegui("DELETE FROM MOVMAG")
        ' With MOVMAG emptied there is nothing to export, and FileRegcassa fails with a message.
        Assert.False(oPos.FileRegcassa())
        Assert.Contains(b.Messaggi, Function(m) m.Message.Contains("nessun record da esportare"))
    End Sub

    <Fact>
    Public Sub RigaScartataEScontoSulleConfezioni()
        Dim strDir As String = ""
        Dim b As Banco = Banco(strDir, NO_ATTESA & "UPDATE TABREEC SET tb_sascval = 'S';UPDATE ARTICO SET ar_umpdapr = 'C' WHERE ar_codart = 'CAFFE';" & _
                               "INSERT INTO SETTINGS (st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES ('OPZIONI', '.', '.', 'AbilitaPrezzoUM', '-1');" & _
                               "INSERT INTO LISTINI (codditt, lc_codart, lc_listino, lc_unmis, lc_prezzo) VALUES ('DEMO', 'CAFFE', 1, 'CF', 18)")
        Dim oPos As CLEREGSRE = b.Comanda()
        oPos.dttEt.Rows(0)("et_tipobf") = 2
        ' A quantity of 10000 is over 9999, so this line is left out of the file and only the
        ' coffee line remains first.
        b.Riga("PENNA", 10000)
        ' Two packs of coffee (12 pieces) at 18.00 a pack, 10% off.
        Dim r As DataRow = oPos.dttEc.Rows.Add()
        r("ec_codart") = "CAFFE"
        r("ec_unmis") = "CF"
        r("ec_colli") = 2
        r("ec_scont1") = 10
        ' The coffee row is index 1 because the pen row, at index 0, is still in dttEc even though
        ' the file skips it.
        Assert.True(oPos.CorpoTestPreSalva(oPos.dttEc, 1) AndAlso oPos.RecordSalva(1, False, Nothing))
        Assert.True(oPos.FileRegcassa())
        ' The coupon is 10% of 2 packs at 18.00, so 3.60 (V360).
        Assert.Equal({"PLUD,CODE[             ],n02,P1800,q2,:Caffe macinato 250 g    ;", "COUP,V360,:Sconto 10%              ;"}, _
                     File.ReadAllLines(Path.Combine(strDir, "SR_DATI.TXT")).Take(2).ToArray)
        Assert.Contains(b.Messaggi, Function(m) m.Message.Contains("quantità superiori a 9999") AndAlso m.Message.Contains("scartata"))
    End Sub

    <Fact>
    Public Sub MoltiplicatorePrezzoFrazionario()
        Dim strDir As String = ""
        Dim b As Banco = Banco(strDir, NO_ATTESA & "UPDATE ARTICO SET ar_perqta = 0.5 WHERE ar_codart = 'PENNA';UPDATE ARTICO SET ar_perqta = 1.5 WHERE ar_codart = 'CAFFE'")
        Dim oPos As CLEREGSRE = b.Comanda()
        oPos.dttEt.Rows(0)("et_tipobf") = 2
        Assert.Equal(2D, CDec(b.Riga("PENNA")("ec_valore")))
        b.Riga("CAFFE", 3)
        ' Gross, a multiplier other than 1 discards the line.
        oPos.FileRegcassa()
        ' Each of the two lines has a multiplier other than 1, so each one raises its own message.
        Assert.Equal(2, b.Messaggi.Where(Function(m) m.Message.Contains("moltiplicatore diverso da 1")).Count)
        ' Shown net, each line carries its value: 1.22 / 0.5 and 3 x 3.30 / 1.5.
        oPos.dttRegistratore.Rows(0)("tb_saesvalnet") = "S"
        Assert.True(oPos.FileRegcassa())
        ' Field 3 of each line is the price.
        Assert.Equal({"P244", "P660"}, File.ReadAllLines(Path.Combine(strDir, "SR_DATI.TXT")).Take(2).Select(Function(l) l.Split(","c)(3)).ToArray)
    End Sub

    <Fact>
    Public Sub DisplayPerLaNuovaRigaEPoiCassetto()
        Dim strDir As String = ""
        Dim b As Banco = Banco(strDir, "UPDATE TABREEC SET tb_cfgstr1 = '1'")
        Dim oPos As CLEREGSRE = b.Comanda()
        oPos.dttEt.Rows(0)("et_tipobf") = 2
        b.Riga("PENNA", 2)
        ' The display text is cut to 15 characters and followed by the price, and the same text is
        ' sent for both display lines C1 and C2.
        Assert.Equal({"DISP,N1,C1,:Penna a sfera b 1.22", "DISP,N1,C2,:Penna a sfera b 1.22"}, File.ReadAllLines(Path.Combine(strDir, "SR_DATI.TXT")))
        Assert.True(File.Exists(Path.Combine(strDir, "SR_START.TXT")))
        ' The register has taken the display lines.
        File.Delete(Path.Combine(strDir, "SR_START.TXT"))
        Assert.True(oPos.ApriCassetto())
        ' Opening the drawer rewrites SR_DATI with only OPEN and sets the semaphore again; the
        ' register program answers no receipt for a file that has only DISP and OPEN.
        Assert.Equal("OPEN,N1;", File.ReadAllText(Path.Combine(strDir, "SR_DATI.TXT")))
        Assert.Equal("START", File.ReadAllText(Path.Combine(strDir, "SR_START.TXT")))
    End Sub

    <Fact>
    Public Sub PagamentoConCartaSulPOS()
        Dim strDir As String = ""
        ' Terminal 1 on the workstation makes InizializzaPOS succeed, and payment 5 is a credit
        ' card ("V").
        Dim b As Banco = Banco(strDir, "UPDATE TABREPC SET tb_codcpos = 1;INSERT INTO TABPAGA (codditt, tb_codpaga, tb_despaga, tb_tipincecr) VALUES ('DEMO', 5, 'Carta al POS', 'V')")
        Dim oPos As CLEREGSRE = b.Comanda()
        b.Riga("PENNA", 2)
        oPos.dttEt.Rows(0)("et_codpaga") = 5
        Assert.True(oPos.GeneraDocumento(False))
        Assert.True(oPos.RichiestaPagamentoPOS())
        ' The terminal answers with the lowest TABPAGA code of its card kind, so the document
        ' saves 2, not the 5 entered.
        Assert.Equal(2, CInt(b.Leggi("SELECT tm_codpaga FROM TESTMAG").Rows(0)(0)))
        ' Less than a cent by card: the terminal refuses it, and the clerk cancels the sale.
        With oPos.dttEt.Rows(0)
            .Item("et_codpaga") = 0
            .Item("et_codpaga2") = 5
            ' 0.004 rounds to 0.00, which is not above zero, so the terminal answers POS_ERROR
            ' "Importo non valido".
            .Item("et_pagato2") = 0.004D
        End With
        b.Risposta = "CANCEL"
        Assert.False(oPos.RichiestaPagamentoPOS())
        Assert.Contains(b.Messaggi, Function(m) m.TipoEvento = "MSG_YESNOCANC" AndAlso m.Message.Contains("Importo non valido"))
        ' After the cancel no TESTMAG row remains, including the one generated above.
        Assert.Equal(0, CInt(b.Leggi("SELECT COUNT(*) FROM TESTMAG").Rows(0)(0)))
    End Sub

End Class
