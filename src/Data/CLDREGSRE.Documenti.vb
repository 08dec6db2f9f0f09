''' <summary>
''' Data layer of the sale: saved documents and orders (open, search, update), stock, sizes and
''' the button layout.
''' </summary>
Partial Public Class CLDREGSRE

    ''' <summary>
    ''' Reads a saved document into a fresh ds, as the sale reads it: TESTA (TESTMAG, tm_ names,
    ''' with the number and date as tm_numcom/tm_datcom), CORPO (MOVMAG, mm_numcom), TESTAC
    ''' (TESTMAGC, one row) and an empty SCHETRASP. True when the document exists.
    ''' </summary>
    Public Overridable Function ApriDocumento(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                              ByVal lNumdoc As Integer, ByRef ds As DataSet) As Boolean
        Dim arChiave() As Object = {strDitta, strTipork, nAnno, strSerie, lNumdoc}
        ds = New DataSet
        Dim dtt As DataTable = OpenRecordset("SELECT * FROM TESTMAG WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4", arChiave)
        dtt.Columns("tm_numdoc").ColumnName = "tm_numcom"
        dtt.Columns("tm_datdoc").ColumnName = "tm_datcom"
        dtt.TableName = "TESTA"
        ds.Tables.Add(dtt)
        dtt = OpenRecordset("SELECT * FROM MOVMAG WHERE codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4 ORDER BY mm_riga", arChiave)
        dtt.Columns("mm_numdoc").ColumnName = "mm_numcom"
        dtt.TableName = "CORPO"
        ds.Tables.Add(dtt)
        ColonneVendita(ds, "mm_quant", {})
        dtt = OpenRecordset("SELECT * FROM TESTMAGC WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4", arChiave)
        dtt.TableName = "TESTAC"
        ds.Tables.Add(dtt)
        SetTableDefaultValueFromDB("TESTMAGC", "TESTAC", ds)
        If dtt.Rows.Count = 0 Then dtt.Rows.Add(arChiave)
        ds.Tables.Add("SCHETRASP")
        Return ds.Tables("TESTA").Rows.Count > 0
    End Function

    ''' <summary>
    ''' Reads a saved order into a fresh ds: TESTA (TESTORD, td_ names, number and date as
    ''' td_numcom/td_datcom), CORPO (MOVORD, mo_numcom) and an empty SCHETRASP. True when it exists.
    ''' </summary>
    Public Overridable Function ApriOrdine(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                           ByVal lNumord As Integer, ByRef ds As DataSet) As Boolean
        Dim arChiave() As Object = {strDitta, strTipork, nAnno, strSerie, lNumord}
        ds = New DataSet
        Dim dtt As DataTable = OpenRecordset("SELECT * FROM TESTORD WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4", arChiave)
        dtt.Columns("td_numord").ColumnName = "td_numcom"
        dtt.Columns("td_datord").ColumnName = "td_datcom"
        dtt.TableName = "TESTA"
        ds.Tables.Add(dtt)
        dtt = OpenRecordset("SELECT * FROM MOVORD WHERE codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3 AND mo_numord = @p4 ORDER BY mo_riga", arChiave)
        dtt.Columns("mo_numord").ColumnName = "mo_numcom"
        dtt.TableName = "CORPO"
        ds.Tables.Add(dtt)
        ColonneVendita(ds, "mo_quant", {"xx_causale", "xx_przbol", "xxo_causale", "xxo_causale2", "xxo_orultagg"})
        ds.Tables.Add("SCHETRASP")
        Return ds.Tables("TESTA").Rows.Count > 0
    End Function

    ''' <summary>
    ''' Adds the columns the sale keeps beside the stored ones and that ImpostaDataset adds to
    ''' tickets only (descriptions of the header codes, the lines' article flags and stock signs),
    ''' but those in arEsclusi, which it adds itself; xx_totquant gets the lines' quantity.
    ''' </summary>
    Private Sub ColonneVendita(ByVal ds As DataSet, ByVal strColQuant As String, ByVal arEsclusi() As String)
        For Each strCol As String In {"xx_codese", "xx_codpaga", "xx_codagen", "xx_coddest", "xx_coddest2", "xx_tipobf", "xx_przbol", "xx_codagen2", _
                                      "xx_controp", "xx_magaz", "xx_magaz2", "xx_magimp", "xx_vettor", "xx_vettor2", "xx_caustra", "xx_porto", _
                                      "xx_codcfam", "xx_codstag", "xx_codbanc", "xx_contfatt", "xx_commeca", "xx_coddivi", "xx_codcena", "xx_codcli", "xx_causale"}
            If Array.IndexOf(arEsclusi, strCol) < 0 Then ds.Tables("TESTA").Columns.Add(strCol)
        Next
        For Each strCol As String In {"xxo_tipoopz", "xxo_geslotti", "xxo_gesubic", "xxo_gescomm", "xxo_gestmatr", "xxo_gesfasi", "xxo_codtagl", _
                                      "xxo_codcfam", "xxo_codiva", "xxo_fase", "xxo_controp", "xxo_contocon", "xxo_codcena", "xxo_codclie", "xxo_magaz", _
                                      "xxo_magaz2", "xxo_commeca", "xxo_coddivi", "xxo_orultagg", "xxo_lottox", "xxo_codtpro", "xxo_causale", "xxo_causale2", _
                                      "xxo_esist", "xxo_esist2"}
            If Array.IndexOf(arEsclusi, strCol) < 0 Then ds.Tables("CORPO").Columns.Add(strCol)
        Next
        ds.Tables("TESTA").Columns.Add("xx_totquant", GetType(Decimal))
        For Each dtr As DataRow In ds.Tables("TESTA").Rows
            dtr("xx_totquant") = CLN__STD.NTSCDec(ds.Tables("CORPO").Compute("SUM(" & strColQuant & ")", ""))
        Next
        ds.AcceptChanges()
    End Sub

    ''' <summary>
    ''' The documents matching the filters, one row each (et_tipork, et_anno, et_serie, et_numdoc,
    ''' et_datdoc, et_conto, et_totdoc, et_opnome): saved documents of the kinds asked for, tickets
    ''' (type " ") with bComanda, customer orders (R) and quotes (Q). A zero or blank filter, and a
    ''' date not after 1900, leaves that filter out; dates include both ends; documents of no store
    ''' are found from every store.
    ''' </summary>
    Public Overridable Function CercaDoc(ByVal strDitta As String, ByVal lCliente As Integer, ByVal dtDaData As Date, ByVal dtAData As Date, _
                                         ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, _
                                         ByVal bBollaMov As Boolean, ByVal bComanda As Boolean, ByVal bCorrispettivo As Boolean, ByVal bDDT As Boolean, _
                                         ByVal bFattRicFis As Boolean, ByVal bFattura As Boolean, ByVal bImpClie As Boolean, ByVal bNotaAcc As Boolean, _
                                         ByVal bPreventivo As Boolean, ByVal bRicFisc As Boolean, ByVal bSoloOperatCorrente As Boolean, _
                                         ByVal strNomePc As String, ByVal nNumSco As Integer, ByVal lCodstab As Integer, ByRef dtt As DataTable) As Boolean
        Dim valori As New List(Of Object)
        Dim parti As New List(Of String)
        ' One SELECT per archive: its tables, the prefix of the header and of the extension, its
        ' number and date columns, and the types asked for.
        Dim strTipiDoc As String = String.Concat(If(bBollaMov, "Z", ""), If(bCorrispettivo, "C", ""), If(bDDT, "B", ""), If(bFattRicFis, "S", ""), _
                                                 If(bFattura, "A", ""), If(bNotaAcc, "N", ""), If(bRicFisc, "F", ""))
        Dim strTipiOrd As String = String.Concat(If(bImpClie, "R", ""), If(bPreventivo, "Q", ""))
        If strTipiDoc <> "" Then parti.Add(CercaDocParte("TESTMAG t LEFT JOIN TESTMAGC c ON c.codditt = t.codditt AND c.tm_tipork = t.tm_tipork AND c.tm_anno = t.tm_anno" & _
                                                         " AND c.tm_serie = t.tm_serie AND c.tm_numdoc = t.tm_numdoc", "t.tm_", "c.tm_", "numdoc", "datdoc", "t.tm_tipork", strTipiDoc, _
                                                         strDitta, lCliente, dtDaData, dtAData, nAnno, strSerie, lNumdoc, bSoloOperatCorrente, strNomePc, nNumSco, lCodstab, valori))
        If bComanda AndAlso nNumSco = 0 Then parti.Add(CercaDocParte("TESTCOM t", "t.tc_", "t.tc_", "numcom", "datcom", "' '", Nothing, _
                                                                     strDitta, lCliente, dtDaData, dtAData, nAnno, strSerie, lNumdoc, bSoloOperatCorrente, strNomePc, 0, lCodstab, valori))
        If strTipiOrd <> "" AndAlso nNumSco = 0 Then parti.Add(CercaDocParte("TESTORD t", "t.td_", "t.td_", "numord", "datord", "t.td_tipork", strTipiOrd, _
                                                                             strDitta, lCliente, dtDaData, dtAData, nAnno, strSerie, lNumdoc, bSoloOperatCorrente, strNomePc, 0, lCodstab, valori))
        If parti.Count = 0 Then parti.Add(CercaDocParte("TESTMAG t", "t.tm_", "t.tm_", "numdoc", "datdoc", "t.tm_tipork", "", strDitta, 0, Nothing, Nothing, 0, "", 0, False, "", 0, 0, valori))
        dtt = OpenRecordset(String.Join(" UNION ALL ", parti) & " ORDER BY et_datdoc, et_tipork, et_anno, et_serie, et_numdoc", valori.ToArray)
        Return True
    End Function

    ''' <summary>
    ''' One SELECT of CercaDoc over one archive: strPrefC is where workstation, receipt and store
    ''' are, strTipi the types asked for (Nothing: all).
    ''' </summary>
    Private Function CercaDocParte(ByVal strFrom As String, ByVal strPref As String, ByVal strPrefC As String, ByVal strNum As String, ByVal strDat As String, _
                                   ByVal strTipo As String, ByVal strTipi As String, ByVal strDitta As String, ByVal lCliente As Integer, _
                                   ByVal dtDaData As Date, ByVal dtAData As Date, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, _
                                   ByVal bSoloOperatCorrente As Boolean, ByVal strNomePc As String, ByVal nNumSco As Integer, ByVal lCodstab As Integer, _
                                   ByVal valori As List(Of Object)) As String
        Dim strSQL As String = "SELECT " & strTipo & " AS et_tipork, " & strPref & "anno AS et_anno, " & strPref & "serie AS et_serie, " & _
                               strPref & strNum & " AS et_numdoc, " & strPref & strDat & " AS et_datdoc, " & strPref & "conto AS et_conto, " & _
                               strPref & "totdoc AS et_totdoc, " & strPref & "opnome AS et_opnome FROM " & strFrom
        strSQL &= " WHERE t.codditt = @p" & valori.Count
        valori.Add(strDitta)
        Dim Filtro = Sub(strCond As String, oValore As Object)
                         strSQL &= " AND " & strCond.Replace("@p", "@p" & valori.Count)
                         valori.Add(oValore)
                     End Sub
        If strTipi IsNot Nothing Then
            Dim strLista As New List(Of String)
            For Each c As Char In strTipi
                strLista.Add("'" & c & "'")
            Next
            strSQL &= " AND " & strPref & "tipork IN (" & If(strLista.Count = 0, "''", String.Join(", ", strLista)) & ")"
        End If
        If lCliente <> 0 Then Filtro(strPref & "conto = @p", lCliente)
        If dtDaData > #1/1/1900# Then Filtro("date(" & strPref & strDat & ") >= @p", dtDaData.ToString("yyyy-MM-dd"))
        If dtAData > #1/1/1900# Then Filtro("date(" & strPref & strDat & ") <= @p", dtAData.ToString("yyyy-MM-dd"))
        If nAnno <> 0 Then Filtro(strPref & "anno = @p", nAnno)
        If strSerie <> "" Then Filtro(strPref & "serie = @p", strSerie)
        If lNumdoc <> 0 Then Filtro(strPref & strNum & " = @p", lNumdoc)
        If bSoloOperatCorrente Then Filtro(strPref & "opnome = @p", oApp.User.Nome)
        If strNomePc <> "" Then Filtro(strPrefC & "codrepc = @p", strNomePc)
        If nNumSco <> 0 Then Filtro(strPrefC & "numsco = @p", nNumSco)
        If lCodstab <> 0 Then Filtro("COALESCE(" & strPrefC & "codstab, 0) IN (0, @p)", lCodstab)
        Return strSQL
    End Function

    ''' <summary>Marks the quotes listed in dttPreventivo (anno, serie, num) as taken over by the document: their lines count as fulfilled.</summary>
    Public Overridable Function AggPreventivo(ByVal strDitta As String, ByVal dttPreventivo As DataTable, ByVal dttEtDoc As DataTable) As Boolean
        For Each dtr As DataRow In dttPreventivo.Rows
            Execute("UPDATE MOVORD SET mo_quaeva = mo_quant WHERE codditt = @p0 AND mo_tipork = 'Q' AND mo_anno = @p1 AND mo_serie = @p2 AND mo_numord = @p3", _
                    strDitta, CLN__STD.NTSCInt(dtr("anno")), CLN__STD.NTSCStr(dtr("serie")), CLN__STD.NTSCInt(dtr("num")))
        Next
        Return True
    End Function

    ''' <summary>
    ''' The final stock of the article in the warehouse: one row with ar_stainv, ar_gescomm and
    ''' the ap_ quantities summed over job orders and sizes (none when the article is unknown).
    ''' </summary>
    Public Overridable Function ChekEsistenzaFinale(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal nMagaz As Integer, _
                                                    ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset(SqlEsistenza(""), strDitta, strCodart, nMagaz, nFase)
        Return True
    End Function

    ''' <summary>The final stock of a size of the article in the warehouse.</summary>
    Public Overridable Function ChekEsistenzaFinaleTC(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal strTaglia As String, _
                                                      ByVal nMagaz As Integer, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset(SqlEsistenza(" AND ap_tctaglia = @p4"), strDitta, strCodart, nMagaz, nFase, strTaglia)
        Return True
    End Function

    Private Function SqlEsistenza(ByVal strFiltro As String) As String
        Return "SELECT ar_stainv, ar_gescomm, COALESCE(SUM(ap_esist), 0) AS ap_esist, COALESCE(SUM(ap_prenot), 0) AS ap_prenot," & _
               " COALESCE(SUM(ap_impeg), 0) AS ap_impeg, COALESCE(SUM(ap_ordin), 0) AS ap_ordin FROM ARTICO LEFT JOIN ARTPRO" & _
               " ON ARTPRO.codditt = ARTICO.codditt AND ap_codart = ar_codart AND ap_magaz = @p2 AND ap_fase = @p3" & strFiltro & _
               " WHERE ARTICO.codditt = @p0 AND ar_codart = @p1 GROUP BY ar_codart, ar_stainv, ar_gescomm"
    End Function

    ''' <summary>The progressive of the cash movement of a document (0 when none).</summary>
    Public Overridable Function ProgrMovCassaDaDoc(ByVal oDoc As NTSDoc) As Integer
        Return CLN__STD.NTSCInt(OpenRecordset("SELECT MAX(mc_progr) FROM MOVCASSA WHERE codditt = @p0 AND mc_tipork = @p1 AND mc_anno = @p2 AND mc_serie = @p3 AND mc_numdoc = @p4", _
                                              oDoc.strDitta, oDoc.strTipork, oDoc.nAnno, oDoc.strSerie, oDoc.lNumdoc).Rows(0)(0))
    End Function

    ''' <summary>Stamps today as the date the customer's data were last updated; False when the customer is unknown.</summary>
    Public Overridable Function AggiornaDataDatiClie(ByVal strDitta As String, ByVal lConto As Integer) As Boolean
        Return Execute("UPDATE ANAGRA SET an_ultagg = @p2 WHERE codditt = @p0 AND an_conto = @p1", strDitta, lConto, Today) > 0
    End Function

    ''' <summary>The button layout of the store and department (CONFPULS), by button.</summary>
    Public Overridable Function CaricaConfigurazionePulsanti(ByVal strDitta As String, ByVal lCodstab As Integer, ByVal lCodrere As Integer) As DataTable
        Return OpenRecordset("SELECT * FROM CONFPULS WHERE codditt = @p0 AND pu_codstab = @p1 AND pu_codrere = @p2 ORDER BY pu_pulsante", strDitta, lCodstab, lCodrere)
    End Function

    ''' <summary>Every size table (TABTAGL, tb_dest01..24).</summary>
    Public Overridable Function CaricaTaglie(ByVal strDitta As String, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT * FROM TABTAGL WHERE codditt = @p0 ORDER BY tb_codtagl", strDitta)
        Return True
    End Function

    ''' <summary>The receipt data of a saved document (tm_numsco, tm_datsco, tm_orasco).</summary>
    Public Overridable Function CheckScontrinoStampato(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                       ByVal lNumdoc As Integer, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT tm_numsco, tm_datsco, tm_orasco FROM TESTMAGC WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4", _
                            strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    ''' <summary>Sets the printed flag on a saved document.</summary>
    Public Overridable Sub AggiornaFlagStampato(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer)
        Execute("UPDATE TESTMAG SET tm_stampato = 'S' WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4", _
                strDitta, strTipork, nAnno, strSerie, lNumdoc)
    End Sub

End Class
