''' <summary>
''' Data layer of the sale: orders, advances and article lists taken into the document.
''' </summary>
Partial Public Class CLDREGSRE

    ''' <summary>The header of an order; False when it does not exist.</summary>
    Public Overridable Function GetTestord(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                           ByVal lNumord As Integer, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT * FROM TESTORD WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4", _
                            strDitta, strTipork, nAnno, strSerie, lNumord)
        Return dtt.Rows.Count > 0
    End Function

    ''' <summary>
    ''' The lines of an order still to fulfil (lRiga 0 = all), mo_* with the article's ar_codiva, and
    ''' in dttTC the size quantities (mo_quant01..24, mo_quaeva01..24) of its lines that have sizes.
    ''' </summary>
    Public Overridable Function GetMovord(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                          ByVal lNumord As Integer, ByVal lRiga As Integer, ByRef dttRighe As DataTable, ByRef dttTC As DataTable) As Boolean
        Dim strWhere As String = " WHERE MOVORD.codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3 AND mo_numord = @p4" & _
                                 " AND (@p5 = 0 OR mo_riga = @p5) AND NOT (mo_quant > 0 AND mo_quaeva >= mo_quant)"
        dttRighe = OpenRecordset("SELECT MOVORD.*, COALESCE(ar_codiva, 0) AS ar_codiva FROM MOVORD" & _
                                 " LEFT JOIN ARTICO ON ARTICO.codditt = MOVORD.codditt AND ar_codart = mo_codart" & strWhere & " ORDER BY mo_riga", _
                                 strDitta, strTipork, nAnno, strSerie, lNumord, lRiga)
        Dim strTaglie As String = ""
        Dim strSomma As String = "0"
        For i As Integer = 1 To 24
            strTaglie &= ", mo_quant" & CLN__STD.strSuffisso00(i) & ", mo_quaeva" & CLN__STD.strSuffisso00(i)
            strSomma &= " + mo_quant" & CLN__STD.strSuffisso00(i)
        Next
        dttTC = OpenRecordset("SELECT mo_riga" & strTaglie & " FROM MOVORD" & strWhere & " AND " & strSomma & " > 0 ORDER BY mo_riga", _
                              strDitta, strTipork, nAnno, strSerie, lNumord, lRiga)
        Return True
    End Function

    ''' <summary>The saved lines of a document that fulfil order lines (mm_ortipo, mm_oranno, ..., mm_salcon).</summary>
    Public Overridable Function GetOrdiniEvasiDaMovmag(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                       ByVal lNumdoc As Integer, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT mm_riga, mm_salcon, mm_ortipo, mm_oranno, mm_orserie, mm_ornum, mm_orriga, mm_quant, mm_npnum FROM MOVMAG" & _
                            " WHERE codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4 AND mm_ornum <> 0 ORDER BY mm_riga", _
                            strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    ''' <summary>
    ''' The headers of the customer's orders and quotes (R, Q) with lines still open, for selection
    ''' (xx_sel "N"); with bSoloRigheAttive only lines not set aside (mo_stasino "N") count.
    ''' </summary>
    Public Overridable Function CercaTestateDaEvadere(ByVal strDitta As String, ByVal lConto As Integer, ByVal bSoloRigheAttive As Boolean, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT td_tipork, td_anno, td_serie, td_numord, td_datord, td_datcons, td_riferim, td_codpaga, td_totdoc FROM TESTORD" & _
                            " WHERE codditt = @p0 AND td_conto = @p1 AND td_tipork IN ('R', 'Q') AND EXISTS (SELECT 1 FROM MOVORD" & _
                            " WHERE MOVORD.codditt = TESTORD.codditt AND mo_tipork = td_tipork AND mo_anno = td_anno AND mo_serie = td_serie" & _
                            " AND mo_numord = td_numord AND mo_flevapre <> 'S' AND mo_quant > mo_quaeva AND (@p2 = 0 OR mo_stasino <> 'N'))" & _
                            " ORDER BY td_datord, td_tipork, td_anno, td_serie, td_numord", strDitta, lConto, If(bSoloRigheAttive, 1, 0))
        dtt.Columns.Add("xx_sel", GetType(String)).DefaultValue = "N"
        For Each dtr As DataRow In dtt.Rows
            dtr("xx_sel") = "N"
        Next
        Return True
    End Function

    ''' <summary>
    ''' The customer's open order lines (R) for the fulfilment grid: mo_* (with the size quantities
    ''' when bModTCO), the order date xx_datord, the residual xx_qtares, the quantity to fulfil
    ''' xx_quadaeva[NN], the flags xx_flevasdaeva and xx_seleziona, the ticket that already took the
    ''' line (xx_comanda), the article's size table (xx_codtagl) and the price xx_prezzonetto.
    ''' </summary>
    Public Overridable Function CercaRigheDaEvadere(ByVal strDitta As String, ByVal bModTCO As Boolean, ByVal lConto As Integer, ByRef dtt As DataTable) As Boolean
        Dim strTaglie As String = ""
        If bModTCO Then
            For i As Integer = 1 To 24
                strTaglie &= ", mo_quant" & CLN__STD.strSuffisso00(i) & ", mo_quaeva" & CLN__STD.strSuffisso00(i)
            Next
        End If
        Dim dttLette As DataTable = OpenRecordset("SELECT mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_codart, mo_fase, mo_descr, mo_unmis, mo_quant," & _
                            " mo_quaeva, mo_quapre, mo_datcons, mo_prezzo, mo_scont1, mo_scont2, mo_scont3, mo_scont4, mo_scont5, mo_scont6" & strTaglie & "," & _
                            " td_datord, ar_codtagl, com.numcom FROM MOVORD" & _
                            " JOIN TESTORD ON TESTORD.codditt = MOVORD.codditt AND td_tipork = mo_tipork AND td_anno = mo_anno AND td_serie = mo_serie AND td_numord = mo_numord" & _
                            " LEFT JOIN ARTICO ON ARTICO.codditt = MOVORD.codditt AND ar_codart = mo_codart" & _
                            " LEFT JOIN (SELECT mc_ortipo, mc_oranno, mc_orserie, mc_ornum, mc_orriga, MIN(mc_numcom) AS numcom FROM MOVCOM" & _
                            " WHERE codditt = @p0 AND mc_ornum <> 0 GROUP BY mc_ortipo, mc_oranno, mc_orserie, mc_ornum, mc_orriga) com" & _
                            " ON com.mc_ortipo = mo_tipork AND com.mc_oranno = mo_anno AND com.mc_orserie = mo_serie AND com.mc_ornum = mo_numord AND com.mc_orriga = mo_riga" & _
                            " WHERE MOVORD.codditt = @p0 AND td_conto = @p1 AND mo_tipork = 'R' AND mo_flevapre <> 'S' AND mo_quant > mo_quaeva" & _
                            " ORDER BY td_datord, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga", strDitta, lConto)
        dtt = dttLette.Clone
        dtt.Columns.Remove("td_datord")
        dtt.Columns.Remove("ar_codtagl")
        dtt.Columns.Remove("numcom")
        dtt.Columns.Add("xx_datord", GetType(Date))
        dtt.Columns.Add("xx_qtares", GetType(Decimal))
        dtt.Columns.Add("xx_quadaeva", GetType(Decimal)).DefaultValue = 0D
        If bModTCO Then
            For i As Integer = 1 To 24
                dtt.Columns.Add("xx_quadaeva" & CLN__STD.strSuffisso00(i), GetType(Decimal)).DefaultValue = 0D
            Next
        End If
        dtt.Columns.Add("xx_flevasdaeva", GetType(String)).DefaultValue = ""
        dtt.Columns.Add("xx_seleziona", GetType(String)).DefaultValue = "N"
        dtt.Columns.Add("xx_comanda", GetType(Integer))
        dtt.Columns.Add("xx_codtagl", GetType(Integer))
        dtt.Columns.Add("xx_prezzonetto", GetType(Decimal))
        For Each dtrLetta As DataRow In dttLette.Rows
            Dim dtr As DataRow = dtt.NewRow
            For Each dtc As DataColumn In dttLette.Columns
                If dtt.Columns.Contains(dtc.ColumnName) Then dtr(dtc.ColumnName) = dtrLetta(dtc)
            Next
            dtr("xx_datord") = dtrLetta("td_datord")
            dtr("xx_qtares") = CLN__STD.NTSCDec(dtrLetta("mo_quant")) - CLN__STD.NTSCDec(dtrLetta("mo_quaeva"))
            If Not IsDBNull(dtrLetta("numcom")) Then dtr("xx_comanda") = CLN__STD.NTSCInt(dtrLetta("numcom"))
            If CLN__STD.NTSCInt(dtrLetta("ar_codtagl")) <> 0 Then dtr("xx_codtagl") = CLN__STD.NTSCInt(dtrLetta("ar_codtagl"))
            dtr("xx_prezzonetto") = CLN__STD.NTSCDec(dtrLetta("mo_prezzo"))
            dtt.Rows.Add(dtr)
        Next
        dtt.TableName = "MOVORD"
        Return True
    End Function

    ''' <summary>
    ''' The customer's advance documents (TESTMAG of a bill type with tb_flacconto "S") up to the
    ''' date, with something left to deduct: tm_totacceva is the net already deducted by the lines of
    ''' other documents that refer to it (mm_actipo..mm_acnum), xxa_accresiduo the net left, and
    ''' xxa_seleziona "N" for selection. lCommeca 0 takes every job.
    ''' </summary>
    Public Overridable Function CercaAcconti(ByVal strDitta As String, ByVal lConto As Integer, ByVal strScorpo As String, ByVal lCommeca As Integer, _
                                             ByVal strData As String, ByRef dtt As DataTable) As Boolean
        dtt = LeggiAcconti(strDitta, lConto, lCommeca, CLN__STD.NTSCDate(strData))
        Return True
    End Function

    ''' <summary>True when the customer has an advance document with something left to deduct.</summary>
    Public Overridable Function EsisteAcconto(ByVal strDitta As String, ByVal lConto As Integer, ByVal strScorpo As String, ByVal lCommeca As Integer) As Boolean
        Return LeggiAcconti(strDitta, lConto, lCommeca, Date.MaxValue).Rows.Count > 0
    End Function

    Private Function LeggiAcconti(ByVal strDitta As String, ByVal lConto As Integer, ByVal lCommeca As Integer, ByVal dtData As Date) As DataTable
        Dim dttLetti As DataTable = OpenRecordset("SELECT tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_datdoc, tm_riferim, tm_codiva_1, tm_totdoc, tm_commeca," & _
                            " (SELECT COALESCE(SUM(mm_valore), 0) FROM MOVMAG WHERE MOVMAG.codditt = TESTMAG.codditt AND mm_tipork = tm_tipork" & _
                            " AND mm_anno = tm_anno AND mm_serie = tm_serie AND mm_numdoc = tm_numdoc) AS netto," & _
                            " (SELECT COALESCE(-SUM(mm_valore), 0) FROM MOVMAG WHERE MOVMAG.codditt = TESTMAG.codditt AND mm_actipo = tm_tipork" & _
                            " AND mm_acanno = tm_anno AND mm_acserie = tm_serie AND mm_acnum = tm_numdoc) AS dedotto FROM TESTMAG" & _
                            " JOIN TABTPBF ON TABTPBF.codditt = TESTMAG.codditt AND tb_codtpbf = tm_tipobf AND tb_flacconto = 'S'" & _
                            " WHERE TESTMAG.codditt = @p0 AND tm_conto = @p1 AND (@p2 = 0 OR tm_commeca = @p2) AND tm_datdoc <= @p3" & _
                            " ORDER BY tm_datdoc, tm_tipork, tm_anno, tm_serie, tm_numdoc", _
                            strDitta, lConto, lCommeca, dtData.ToString("yyyy-MM-dd HH:mm:ss"))
        Dim dtt As DataTable = dttLetti.Clone
        dtt.Columns.Remove("netto")
        dtt.Columns.Remove("dedotto")
        dtt.Columns.Add("tm_totacceva", GetType(Decimal))
        dtt.Columns.Add("xxa_accresiduo", GetType(Decimal))
        dtt.Columns.Add("xxa_seleziona", GetType(String)).DefaultValue = "N"
        For Each dtrLetta As DataRow In dttLetti.Rows
            Dim dResiduo As Decimal = CLN__STD.NTSCDec(dtrLetta("netto")) - CLN__STD.NTSCDec(dtrLetta("dedotto"))
            If dResiduo <= 0 Then Continue For
            Dim dtr As DataRow = dtt.NewRow
            For Each dtc As DataColumn In dttLetti.Columns
                If dtt.Columns.Contains(dtc.ColumnName) Then dtr(dtc.ColumnName) = dtrLetta(dtc)
            Next
            dtr("tm_totacceva") = CLN__STD.NTSCDec(dtrLetta("dedotto"))
            dtr("xxa_accresiduo") = dResiduo
            dtt.Rows.Add(dtr)
        Next
        Return dtt
    End Function

    ''' <summary>The agents of an advance document and its first line (counter-entry, commissions, analytics).</summary>
    Public Overridable Function GetContropAccontiPrimaRiga(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                           ByVal lNumdoc As Integer, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT tm_codagen, tm_codagen2, mm_flstat, mm_provv, mm_provv2, mm_controp, mm_codcfam, mm_commeca, mm_subcommeca, mm_codcena" & _
                            " FROM TESTMAG JOIN MOVMAG ON MOVMAG.codditt = TESTMAG.codditt AND mm_tipork = tm_tipork AND mm_anno = tm_anno" & _
                            " AND mm_serie = tm_serie AND mm_numdoc = tm_numdoc" & _
                            " WHERE TESTMAG.codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4 ORDER BY mm_riga LIMIT 1", _
                            strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    ''' <summary>The articles of a selected article list (lsa_* columns), in their order; items with no article are left out.</summary>
    Public Overridable Function ArticoliInListaSelezionata(ByVal strDitta As String, ByVal lLista As Integer, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT * FROM LISTSAR WHERE codditt = @p0 AND lsa_codlsar = @p1 AND TRIM(lsa_codart) <> '' ORDER BY lsa_riga", strDitta, lLista)
        Return True
    End Function

    ''' <summary>Deletes a selected article list with its articles.</summary>
    Public Overridable Sub CancellaLista(ByVal strDitta As String, ByVal lLista As Integer)
        Execute("DELETE FROM LISTSAR WHERE codditt = @p0 AND lsa_codlsar = @p1", strDitta, lLista)
        Execute("DELETE FROM TABLSAR WHERE codditt = @p0 AND tb_codlsar = @p1", strDitta, lLista)
    End Sub

    ''' <summary>The store of a cash point (TABREPC, through its department); 0 when unknown.</summary>
    Public Overridable Function RitornaStabilimentoDaPuntoCassa(ByVal strDitta As String, ByVal strCodrepc As String) As Integer
        Dim dtt As DataTable = OpenRecordset("SELECT TABRERE.tb_codstab FROM TABREPC JOIN TABRERE ON TABRERE.codditt = TABREPC.codditt" & _
                                             " AND TABRERE.tb_codrere = TABREPC.tb_codrere WHERE TABREPC.codditt = @p0 AND TABREPC.tb_codrepc = @p1", strDitta, strCodrepc)
        If dtt.Rows.Count = 0 Then Return 0
        Return CLN__STD.NTSCInt(dtt.Rows(0)(0))
    End Function

End Class
