Imports System.Globalization

''' <summary>
''' Data layer of the sale: article codes, barcodes, lookup tables and prices of the lines.
''' </summary>
Partial Public Class CLDREGSRE

    ''' <summary>A date as the database stores it, for comparisons in SQL.</summary>
    Protected Shared Function DataDb(ByVal dtData As Date) As String
        Return dtData.Date.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The BARCODE rows of a scanned code (bc_code, bc_codart).</summary>
    Public Overridable Function VerificaBarcode(ByVal strDitta As String, ByVal strBarcode As String, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT * FROM BARCODE WHERE codditt = @p0 AND bc_code = @p1", strDitta, strBarcode)
        Return True
    End Function

    ''' <summary>
    ''' The BARCODE patterns with the placeholder strSegnaposto (QQQQQ weight, VVVVV value) whose
    ''' digits before the placeholder start the 13-digit scan, the most specific first.
    ''' </summary>
    Protected Function BarcodeVariabili(ByVal strDitta As String, ByVal strBarcode As String, ByVal strSegnaposto As String) As DataTable
        Return OpenRecordset("SELECT * FROM BARCODE WHERE codditt = @p0 AND instr(bc_code, @p2) > 0 AND length(bc_code) = length(@p1)" & _
                             " AND substr(bc_code, 1, instr(bc_code, @p3) - 1) = substr(@p1, 1, instr(bc_code, @p3) - 1)" & _
                             " ORDER BY instr(bc_code, @p3) DESC", strDitta, strBarcode, strSegnaposto.PadRight(5, strSegnaposto(0)), strSegnaposto)
    End Function

    ''' <summary>The weight barcode patterns (Q placeholders) matching a 13-digit scan, in a fresh table.</summary>
    Public Overridable Function BarcodePeso(ByVal strDitta As String, ByVal strBarcode As String, ByRef dtt As DataTable) As Boolean
        dtt = BarcodeVariabili(strDitta, strBarcode, "Q")
        Return True
    End Function

    ''' <summary>The value barcode patterns (V placeholders) matching a 13-digit scan, in a fresh table.</summary>
    Public Overridable Function BarcodeValore(ByVal strDitta As String, ByVal strBarcode As String, ByRef dtt As DataTable) As Boolean
        dtt = BarcodeVariabili(strDitta, strBarcode, "V")
        Return True
    End Function

    ''' <summary>The handling unit (UdC) of a scanned code, with its article in mp_codart.</summary>
    Public Overridable Function VerificaUdC(ByVal strDitta As String, ByVal strCodice As String, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT * FROM UDC WHERE codditt = @p0 AND mp_barcode = @p1", strDitta, strCodice)
        Return True
    End Function

    ''' <summary>The article (ar_* columns) of a supplier article code.</summary>
    Public Overridable Function VerificaCodarfo(ByVal strDitta As String, ByVal strCodarfo As String, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT a.* FROM CODARFO c INNER JOIN ARTICO a ON a.codditt = c.codditt AND a.ar_codart = c.caf_codart" & _
                            " WHERE c.codditt = @p0 AND c.caf_codarfo = @p1 ORDER BY c.caf_conto", strDitta, strCodarfo)
        Return True
    End Function

    ''' <summary>The VAT on a net amount at the rate of the VAT code, rounded to nDec decimals.</summary>
    Public Overridable Function CalcolaIva(ByVal dImponibile As Decimal, ByVal lCodiva As Integer, ByVal nDec As Integer) As Decimal
        Return CLN__STD.ArrDbl(dImponibile * AliquotaIva(lCodiva) / 100, nDec)
    End Function

    ''' <summary>True when promotions for the article are valid on the date (promotional prices or discounts).</summary>
    Public Overridable Function VerificaPresenzaPromozioni(ByVal strDitta As String, ByVal strCodart As String, ByVal strData As String) As Boolean
        Dim strD As String = DataDb(CLN__STD.NTSCDate(strData))
        Return CLN__STD.NTSCInt(OpenRecordset("SELECT (SELECT COUNT(*) FROM LISTINI WHERE codditt = @p0 AND lc_codart = @p1 AND lc_codtpro <> 0" & _
                                              " AND lc_datagg <= @p2 AND lc_datscad >= @p2) + (SELECT COUNT(*) FROM SCONTI WHERE codditt = @p0" & _
                                              " AND so_codart = @p1 AND so_codtpro <> 0 AND so_datagg <= @p2 AND so_datscad >= @p2)", _
                                              strDitta, strCodart, strD).Rows(0)(0)) > 0
    End Function

    ''' <summary>The components of a kit article (ak_codfigli, ak_desfigli, ak_unmis, ak_ump, ak_quant).</summary>
    Public Overridable Function GetArticoFigliKit(ByVal strDitta As String, ByVal strCodart As String, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT * FROM ARTKIT WHERE codditt = @p0 AND ak_codart = @p1 ORDER BY ak_riga", strDitta, strCodart)
        Return True
    End Function

    ''' <summary>All the VAT codes (TABCIVA), with no company.</summary>
    Public Overridable Sub GetTabciva(ByRef dtt As DataTable)
        dtt = OpenRecordset("SELECT * FROM TABCIVA WHERE codditt = @p0 ORDER BY tb_codciva", oApp.Ditta)
    End Sub

    ''' <summary>The sales counter-entries (TABCOVE) of the company.</summary>
    Public Overridable Sub GetTabcove(ByVal strDitta As String, ByRef dtt As DataTable)
        dtt = OpenRecordset("SELECT * FROM TABCOVE WHERE codditt = @p0 ORDER BY tb_codcove", strDitta)
    End Sub

    ''' <summary>The cost centres (TABCENA) of the company.</summary>
    Public Overridable Sub GetTabcena(ByVal strDitta As String, ByRef dtt As DataTable)
        dtt = OpenRecordset("SELECT * FROM TABCENA WHERE codditt = @p0 ORDER BY tb_codcena", strDitta)
    End Sub

    ''' <summary>The warehouses (TABMAGA) of the company, with their store in tb_codstab.</summary>
    Public Overridable Sub GetTabmaga(ByVal strDitta As String, ByRef dtt As DataTable)
        dtt = OpenRecordset("SELECT * FROM TABMAGA WHERE codditt = @p0 ORDER BY tb_codmaga", strDitta)
    End Sub

    ''' <summary>The quantity of an order line, in dQta.</summary>
    Public Overridable Sub GetQtaOrdine(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                        ByVal lNumord As Integer, ByVal lRiga As Integer, ByRef dQta As Decimal)
        Dim dtt As DataTable = OpenRecordset("SELECT mo_quant FROM MOVORD WHERE codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3" & _
                                             " AND mo_numord = @p4 AND mo_riga = @p5", strDitta, strTipork, nAnno, strSerie, lNumord, lRiga)
        dQta = If(dtt.Rows.Count > 0, CLN__STD.NTSCDec(dtt.Rows(0)(0)), 0D)
    End Sub

    ''' <summary>
    ''' The discounts (SCON) and price lists (LIST) of the article for the customer of the header,
    ''' filtered by register and, unless bAltriNegozi, by this shop.
    ''' </summary>
    Public Overridable Function CompilaGriglia(ByVal strDitta As String, ByVal dtrEt As DataRow, ByVal dtrEc As DataRow, ByVal lCodrere As Integer, _
                                               ByVal bAltriNegozi As Boolean, ByRef dsOut As DataSet) As Boolean
        Dim strCodart As String = CLN__STD.NTSCStr(dtrEc("ec_codart"))
        Dim lConto As Integer = CLN__STD.NTSCInt(dtrEt("et_conto"))
        Dim strSQL As String = "SELECT l.*, t.tb_deslist, t.tb_ivato, 'N' AS xx_colorl FROM LISTINI l LEFT JOIN TABLIST t ON t.codditt = l.codditt" & _
                               " AND t.tb_codlist = l.lc_listino WHERE l.codditt = @p0 AND l.lc_codart = @p1 AND (l.lc_conto = 0 OR l.lc_conto = @p2)"
        ' This shop's lists: the document's and the register's; the customer's own prices always.
        If Not bAltriNegozi Then strSQL &= " AND (l.lc_conto <> 0 OR l.lc_listino = @p3 OR l.lc_listino IN (SELECT tb_listino FROM TABRERE WHERE codditt = @p0 AND tb_codrere = @p4))"
        dsOut = New DataSet
        Dim dttList As DataTable = OpenRecordset(strSQL & " ORDER BY l.lc_listino, l.lc_conto, l.lc_codtpro, l.lc_unmis, l.lc_daquant", _
                                                 strDitta, strCodart, lConto, CLN__STD.NTSCInt(dtrEt("et_listino")), lCodrere)
        dttList.TableName = "LIST"
        dsOut.Tables.Add(dttList)
        Dim dttScon As DataTable = OpenRecordset("SELECT s.*, ' ' AS xx_tipo, 'N' AS xx_colors FROM SCONTI s WHERE s.codditt = @p0 AND s.so_codart IN (' ', @p1)" & _
                                                 " AND s.so_conto IN (0, @p2)" & _
                                                 " AND s.so_clscan IN (0, (SELECT an_clascon FROM ANAGRA WHERE codditt = @p0 AND an_conto = @p2))" & _
                                                 " AND s.so_clscar IN (0, (SELECT ar_clascon FROM ARTICO WHERE codditt = @p0 AND ar_codart = @p1))" & _
                                                 " AND (s.so_conto <> 0 OR s.so_codart <> ' ' OR s.so_clscan <> 0 OR s.so_clscar <> 0)" & _
                                                 " ORDER BY s.so_conto DESC, s.so_codart DESC, s.so_daquant", strDitta, strCodart, lConto)
        dttScon.TableName = "SCON"
        dsOut.Tables.Add(dttScon)
        Return True
    End Function

    ''' <summary>The unit price (net of VAT) of the article in the price list used for markup and margin; 0 when it has none.</summary>
    Public Overridable Function RitornaPrezzoPerCalcoloRic_Marg(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal lCoddest As Integer, _
                                                                ByVal nListino As Integer, ByVal nValuta As Integer, ByVal nMagaz As Integer, ByVal strData As String, _
                                                                ByVal dQuant As Decimal, ByVal nFase As Integer, ByVal strUmp As String) As Decimal
        Dim dtt As DataTable = OpenRecordset("SELECT l.lc_prezzo, t.tb_ivato, a.ar_codiva FROM LISTINI l INNER JOIN ARTICO a ON a.codditt = l.codditt AND a.ar_codart = l.lc_codart" & _
                                             " LEFT JOIN TABLIST t ON t.codditt = l.codditt AND t.tb_codlist = l.lc_listino" & _
                                             " WHERE l.codditt = @p0 AND l.lc_codart = @p1 AND l.lc_listino = @p2 AND l.lc_conto = 0 AND l.lc_codtpro = 0" & _
                                             " AND l.lc_unmis IN ('', @p3) AND l.lc_fase IN (0, @p4) AND l.lc_daquant <= @p5 AND l.lc_aquant >= @p5" & _
                                             " AND l.lc_datagg <= @p6 AND l.lc_datscad >= @p6 ORDER BY l.lc_fase DESC, l.lc_daquant DESC LIMIT 1", _
                                             strDitta, strCodart, nListino, strUmp, nFase, Math.Abs(dQuant), DataDb(CLN__STD.NTSCDate(strData)))
        If dtt.Rows.Count = 0 Then Return 0
        Dim dPrezzo As Decimal = CLN__STD.NTSCDec(dtt.Rows(0)("lc_prezzo"))
        If CLN__STD.NTSCStr(dtt.Rows(0)("tb_ivato")) = "S" Then Scorporo(dPrezzo, CLN__STD.NTSCInt(dtt.Rows(0)("ar_codiva")), dPrezzo, 0, oApp.NDecPrzUn)
        Return dPrezzo
    End Function

End Class
