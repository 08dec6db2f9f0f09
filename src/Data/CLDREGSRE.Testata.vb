''' <summary>
''' Data layer of the sale: order tickets (comande), header settings and till closings.
''' </summary>
Partial Public Class CLDREGSRE

    ''' <summary>Writes the ticket of the DataSet (TESTA, CORPO, REPRATRESI) in state strState ("D" deletes it).</summary>
    Public Overridable Function SalvaComanda(ByVal strDitta As String, ByRef ds As DataSet, ByVal strState As String) As Boolean
        Dim lNumcom As Integer = CLN__STD.NTSCInt(ds.Tables("TESTA").Rows(0)("et_numcom"))
        Using tr As Mono.Data.Sqlite.SqliteTransaction = oConn.BeginTransaction
            CancellaComanda(strDitta, lNumcom)
            Execute("DELETE FROM REPRATRESI WHERE codditt = @p0 AND pr_anno = 0 AND pr_numdoc = @p1", strDitta, lNumcom)
            If strState <> "D" Then
                ScriviRighe("TESTCOM", ds.Tables("TESTA"), "et_", "tc_")
                ScriviRighe("MOVCOM", ds.Tables("CORPO"), "ec_", "mc_")
                If ds.Tables.Contains("REPRATRESI") Then ScriviRighe("REPRATRESI", ds.Tables("REPRATRESI"), "", "")
            End If
            tr.Commit()
        End Using
        Return True
    End Function

    ''' <summary>Reads a ticket into ds: TESTA (tc_*, empty when not found) and CORPO (mc_*).</summary>
    Public Overridable Sub ApriComanda(ByVal strDitta As String, ByVal lNumcom As Integer, ByRef ds As DataSet)
        ds = New DataSet
        Dim dtt As DataTable = OpenRecordset("SELECT * FROM TESTCOM WHERE codditt = @p0 AND tc_numcom = @p1", strDitta, lNumcom)
        dtt.TableName = "TESTA"
        ds.Tables.Add(dtt)
        dtt = OpenRecordset("SELECT * FROM MOVCOM WHERE codditt = @p0 AND mc_numcom = @p1 ORDER BY mc_riga", strDitta, lNumcom)
        dtt.TableName = "CORPO"
        ds.Tables.Add(dtt)
        dtt = OpenRecordset("SELECT * FROM REPRATRESI WHERE codditt = @p0 AND pr_anno = 0 AND pr_numdoc = @p1", strDitta, lNumcom)
        dtt.TableName = "REPRATRESI"
        ds.Tables.Add(dtt)
    End Sub

    ''' <summary>Deletes an order ticket once it has been fulfilled.</summary>
    Public Overridable Sub CancellaComanda(ByVal strDitta As String, ByVal lNumcom As Integer, Optional ByVal oTrans As Object = Nothing)
        Execute("DELETE FROM MOVCOM WHERE codditt = @p0 AND mc_numcom = @p1", strDitta, lNumcom)
        Execute("DELETE FROM TESTCOM WHERE codditt = @p0 AND tc_numcom = @p1", strDitta, lNumcom)
    End Sub

    ''' <summary>The open tickets of the customer (or of all, for the generic one) in the store.</summary>
    Public Overridable Function CercaComande(ByVal strDitta As String, ByVal lConto As Integer, ByVal lClienteGenerico As Integer, ByVal lCodstab As Integer, _
                                             ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT tc_numcom, tc_datcom, tc_conto, an_descr1, tc_totdoc, tc_codrepc, tc_opnome FROM TESTCOM" & _
                            " LEFT JOIN ANAGRA ON ANAGRA.codditt = TESTCOM.codditt AND an_conto = tc_conto" & _
                            " INNER JOIN TABREPC ON TABREPC.codditt = TESTCOM.codditt AND tb_codrepc = tc_codrepc" & _
                            " INNER JOIN TABRERE ON TABRERE.codditt = TESTCOM.codditt AND TABRERE.tb_codrere = TABREPC.tb_codrere" & _
                            " WHERE TESTCOM.codditt = @p0 AND tb_codstab = @p1 AND (@p2 = @p3 OR tc_conto = @p2)" & _
                            " ORDER BY tc_numcom", strDitta, lCodstab, lConto, lClienteGenerico)
        Return True
    End Function

    ''' <summary>True when the ticket still exists.</summary>
    Public Overridable Function VerificaComandaEsiste(ByVal strDitta As String, ByVal lNumcom As Integer) As Boolean
        Return OpenRecordset("SELECT 1 FROM TESTCOM WHERE codditt = @p0 AND tc_numcom = @p1", strDitta, lNumcom).Rows.Count > 0
    End Function

    ''' <summary>The series usable for the document type on the cash point (column serie).</summary>
    Public Overridable Function GetSerie(ByVal strDitta As String, ByVal strTipork As String, ByVal strNomePc As String, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT sp_serie AS serie FROM SERIEPC WHERE codditt = @p0 AND sp_tipork = @p1 AND sp_codrepc = @p2", strDitta, strTipork, strNomePc)
        Return True
    End Function

    ''' <summary>The document reason (tkt_tipobf) for the customer and document type.</summary>
    Public Overridable Function GetTipoBFFromContoETipoRk(ByVal strDitta As String, ByVal strTipork As String, ByVal lConto As Integer, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT tkt_tipobf FROM CLITIPBF WHERE codditt = @p0 AND tkt_tipork = @p1 AND tkt_conto = @p2", strDitta, strTipork, lConto)
        Return True
    End Function

    ''' <summary>
    ''' The accounting year (esercizio) of a date, in nEscomp: the year of TABESCO that holds the
    ''' date, else the calendar year.
    ''' </summary>
    Public Overridable Sub EscompFromDate(ByVal strDitta As String, ByVal dtData As Date, ByRef nEscomp As Integer, Optional ByVal oOpzioni As Object = Nothing)
        Dim dtt As DataTable = OpenRecordset("SELECT tb_codesco FROM TABESCO WHERE codditt = @p0 AND date(tb_dtinies) <= date(@p1) AND date(tb_dtfines) >= date(@p1)", strDitta, dtData.Date)
        nEscomp = If(dtt.Rows.Count > 0, CLN__STD.NTSCInt(dtt.Rows(0)(0)), dtData.Year)
    End Sub

    ''' <summary>True when the document reason (TABTPBF) is a split-payment one.</summary>
    Public Overridable Function CheckCausaleSplitPaymentFromTpbf(ByVal strDitta As String, ByVal nTipobf As Integer) As Boolean
        Return OpenRecordset("SELECT 1 FROM TABTPBF WHERE codditt = @p0 AND tb_codtpbf = @p1 AND tb_splitpay = 'S'", strDitta, nTipobf).Rows.Count > 0
    End Function

    ''' <summary>The till closing of a progressive (cc_dachiu, cc_orachiu, cc_opnome).</summary>
    Public Overridable Sub GetInfoChiusura(ByVal strDitta As String, ByVal lProgchiu As Integer, ByRef dtt As DataTable)
        dtt = OpenRecordset("SELECT cc_dachiu, cc_orachiu, cc_opnome FROM CHIUCASSA WHERE codditt = @p0 AND cc_progchiu = @p1", strDitta, lProgchiu)
    End Sub

End Class
