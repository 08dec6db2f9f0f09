''' <summary>
''' Data layer of the sale: gift cards, vouchers, prepaid and loyalty cards, return practices.
''' Card and voucher movements live in MOVGIFT, points in TESPUNTI, return cases in REPRATRESI.
''' </summary>
Partial Public Class CLDREGSRE

    ''' <summary>The movements of a voucher (mg_* columns): those of its code on article "D".</summary>
    Public Overridable Function VerificaBuono(ByVal strDitta As String, ByVal strMatric As String, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT * FROM MOVGIFT WHERE codditt = @p0 AND mg_matric = @p1 AND mg_codtes = 0 AND mg_codart = 'D' ORDER BY mg_progr", _
                            strDitta, strMatric)
        Return True
    End Function

    ''' <summary>The movements of a gift card (mg_* columns), its sale first; none when it was never sold.</summary>
    Public Overridable Function ValidaGiftCard(ByVal strDitta As String, ByVal strMatric As String, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT * FROM MOVGIFT WHERE codditt = @p0 AND mg_matric = @p1 AND mg_codtes = 0 AND mg_codart <> 'D' ORDER BY mg_progr", _
                            strDitta, strMatric)
        Return True
    End Function

    ''' <summary>The VAT code of the document that issued a voucher (its first VAT line; 0 when none).</summary>
    Public Overridable Function DeterminaIVABuono(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                  ByVal lNumdoc As Integer) As Integer
        Dim dtt As DataTable = OpenRecordset("SELECT tm_codiva_1 FROM TESTMAG WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4", _
                                             strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Return If(dtt.Rows.Count > 0, CLN__STD.NTSCInt(dtt.Rows(0)(0)), 0)
    End Function

    ''' <summary>
    ''' Records the sale (activation) of the gift cards of a saved document: one movement of the
    ''' line's value for each line of a gift-card article with a card code, credit expiring with
    ''' the article's ag_dtscad. Earlier gift movements of the document are replaced.
    ''' </summary>
    Public Overridable Function AttivaGiftCard(ByVal dttEt As DataTable, ByVal dttEc As DataTable) As Boolean
        Dim dtrEt As DataRow = dttEt.Rows(0)
        Dim strDitta As String = CLN__STD.NTSCStr(dtrEt("codditt"))
        CancellaMovGiftCard(strDitta, CLN__STD.NTSCStr(dtrEt("et_tipork")), CLN__STD.NTSCInt(dtrEt("et_anno")), CLN__STD.NTSCStr(dtrEt("et_serie")), NumeroDoc(dtrEt))
        For Each dtrEc As DataRow In dttEc.Rows
            If dtrEc.RowState = DataRowState.Deleted OrElse CLN__STD.NTSCStr(dtrEc("ec_matric")).Trim = "" Then Continue For
            Dim dttGift As DataTable = OpenRecordset("SELECT ag_dtscad FROM ARTICOGIFT WHERE codditt = @p0 AND ag_codart = @p1", strDitta, CLN__STD.NTSCStr(dtrEc("ec_codart")))
            If dttGift.Rows.Count = 0 Then Continue For
            ScriviMovGift(dtrEt, dtrEc, dttGift.Rows(0)("ag_dtscad"))
        Next
        Return True
    End Function

    ''' <summary>
    ''' Records the use of the gift cards and vouchers of the sale's lines on a saved document: one
    ''' movement of each (negative) line, credit expiring as the card's first movement says.
    ''' Earlier gift movements of the document are replaced.
    ''' </summary>
    Public Overridable Function ConsumaGiftCard(ByVal dttEt As DataTable, ByVal dtrGift() As DataRow) As Boolean
        Dim dtrEt As DataRow = dttEt.Rows(0)
        Dim strDitta As String = CLN__STD.NTSCStr(dtrEt("codditt"))
        CancellaMovGiftCard(strDitta, CLN__STD.NTSCStr(dtrEt("et_tipork")), CLN__STD.NTSCInt(dtrEt("et_anno")), CLN__STD.NTSCStr(dtrEt("et_serie")), NumeroDoc(dtrEt))
        For Each dtrEc As DataRow In dtrGift
            Dim dttPrimo As DataTable = OpenRecordset("SELECT mg_dtscad FROM MOVGIFT WHERE codditt = @p0 AND mg_matric = @p1 AND mg_codtes = 0 ORDER BY mg_progr LIMIT 1", _
                                                      strDitta, CLN__STD.NTSCStr(dtrEc("ec_matric")))
            ScriviMovGift(dtrEt, dtrEc, If(dttPrimo.Rows.Count > 0, dttPrimo.Rows(0)(0), Nothing))
        Next
        Return True
    End Function

    ''' <summary>Deletes the gift card and voucher movements of a document.</summary>
    Public Overridable Function CancellaMovGiftCard(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                    ByVal lNumdoc As Integer, Optional ByVal oTrans As Object = Nothing) As Boolean
        Execute("DELETE FROM MOVGIFT WHERE codditt = @p0 AND mg_tipork = @p1 AND mg_anno = @p2 AND mg_serie = @p3 AND mg_numdoc = @p4 AND mg_codtes = 0", _
                strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    ''' <summary>
    ''' Charges the prepaid card with what the document pays by card (payments whose
    ''' tb_tipincecr is "T"), in place of what it charged before (True when there is no card).
    ''' </summary>
    Public Overridable Function ScalaTesseraPrepagata(ByVal strDitta As String, ByVal dttEt As DataTable, ByVal lTessera As Integer) As Boolean
        Dim dtrEt As DataRow = dttEt.Rows(0)
        AnnullaPagamentiTesseraPrepagata(strDitta, CLN__STD.NTSCStr(dtrEt("et_tipork")), CLN__STD.NTSCInt(dtrEt("et_anno")), CLN__STD.NTSCStr(dtrEt("et_serie")), NumeroDoc(dtrEt))
        If lTessera = 0 Then Return True
        Dim dImporto As Decimal = 0
        For Each strN As String In {"", "2"}
            If OpenRecordset("SELECT 1 FROM TABPAGA WHERE codditt = @p0 AND tb_codpaga = @p1 AND tb_tipincecr = 'T'", strDitta, CLN__STD.NTSCInt(dtrEt("et_codpaga" & strN))).Rows.Count > 0 Then
                dImporto += CLN__STD.NTSCDec(dtrEt("et_pagato" & strN))
            End If
        Next
        If dImporto = 0 Then Return True
        Execute("INSERT INTO MOVGIFT (codditt, mg_codtes, mg_dtmov, mg_tipork, mg_anno, mg_serie, mg_numdoc, mg_valore, mg_valoreivato) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p7)", _
                strDitta, lTessera, DataDoc(dtrEt), CLN__STD.NTSCStr(dtrEt("et_tipork")), CLN__STD.NTSCInt(dtrEt("et_anno")), CLN__STD.NTSCStr(dtrEt("et_serie")), NumeroDoc(dtrEt), -dImporto)
        Return True
    End Function

    ''' <summary>Cancels the prepaid card payments of a document (its top-ups stay).</summary>
    Public Overridable Function AnnullaPagamentiTesseraPrepagata(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                                 ByVal lNumdoc As Integer) As Boolean
        Execute("DELETE FROM MOVGIFT WHERE codditt = @p0 AND mg_tipork = @p1 AND mg_anno = @p2 AND mg_serie = @p3 AND mg_numdoc = @p4 AND mg_codtes <> 0 AND mg_progrmc = 0", _
                strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    ''' <summary>What a document paid with the prepaid card (one row, mg_valoreivato; none when nothing).</summary>
    Public Overridable Sub ValoreTessereNelDocumento(ByVal strDitta As String, ByVal lCodtes As Integer, ByVal strTipork As String, ByVal nAnno As Integer, _
                                                     ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dtt As DataTable)
        dtt = OpenRecordset("SELECT SUM(mg_valoreivato) AS mg_valoreivato FROM MOVGIFT WHERE codditt = @p0 AND mg_codtes = @p1 AND mg_tipork = @p2 AND mg_anno = @p3" & _
                            " AND mg_serie = @p4 AND mg_numdoc = @p5 AND mg_progrmc = 0 GROUP BY mg_codtes", strDitta, lCodtes, strTipork, nAnno, strSerie, lNumdoc)
    End Sub

    ''' <summary>The retail operation type of card top-ups (TABRETO tb_ricarica "S"; 0 when none).</summary>
    Public Overridable Function CercaTipoOperazioneRicaricaTessera(ByVal strDitta As String) As Integer
        Dim dtt As DataTable = OpenRecordset("SELECT tb_codreto FROM TABRETO WHERE codditt = @p0 AND tb_ricarica = 'S' ORDER BY tb_codreto LIMIT 1", strDitta)
        Return If(dtt.Rows.Count > 0, CLN__STD.NTSCInt(dtt.Rows(0)(0)), 0)
    End Function

    ''' <summary>Links the top-up made by cash movement lProgr, and its card movement, to the document.</summary>
    Public Overridable Sub AggiornaRiferimentiDocSuMovgift(ByVal strDitta As String, ByVal lProgr As Integer, ByVal strTipork As String, ByVal nAnno As Integer, _
                                                          ByVal strSerie As String, ByVal lNumdoc As Integer)
        Execute("UPDATE MOVCASSA SET mc_tipork = @p2, mc_anno = @p3, mc_serie = @p4, mc_numdoc = @p5 WHERE codditt = @p0 AND mc_progr = @p1", _
                strDitta, lProgr, strTipork, nAnno, strSerie, lNumdoc)
        Execute("UPDATE MOVGIFT SET mg_tipork = @p2, mg_anno = @p3, mg_serie = @p4, mg_numdoc = @p5 WHERE codditt = @p0 AND mg_progrmc = @p1", _
                strDitta, lProgr, strTipork, nAnno, strSerie, lNumdoc)
    End Sub

    ''' <summary>The loyalty points booked by a document (one row, column punti; none when none). A blank series is one space.</summary>
    Public Overridable Sub PuntiCollegati(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                          ByVal lNumdoc As Integer, ByRef dtt As DataTable)
        dtt = OpenRecordset("SELECT SUM(tp_punti) AS punti FROM TESPUNTI WHERE codditt = @p0 AND tp_tipork = @p1 AND tp_anno = @p2 AND tp_serie = @p3 AND tp_numdoc = @p4" & _
                            " GROUP BY tp_tipork", strDitta, strTipork, nAnno, CLN__STD.TrascodificaSerie(strSerie), lNumdoc)
    End Sub

    ''' <summary>Books the points of the document of the header row (xx_totpunti) on its card, under series strSerie.</summary>
    Public Overridable Function SalvaPunti(ByVal dtrEt As DataRow, ByVal strSerie As String) As Boolean
        If CLN__STD.NTSCInt(dtrEt("et_codtes")) = 0 Then Return True
        Execute("INSERT INTO TESPUNTI (codditt, tp_codtes, tp_tipork, tp_anno, tp_serie, tp_numdoc, tp_punti) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", _
                CLN__STD.NTSCStr(dtrEt("codditt")), CLN__STD.NTSCInt(dtrEt("et_codtes")), CLN__STD.NTSCStr(dtrEt("et_tipork")), CLN__STD.NTSCInt(dtrEt("et_anno")), _
                CLN__STD.TrascodificaSerie(strSerie), CLN__STD.NTSCInt(dtrEt("et_numcom")), CLN__STD.NTSCInt(dtrEt("xx_totpunti")))
        Return True
    End Function

    ''' <summary>Cancels the points booked by the document of the header row.</summary>
    Public Overridable Function CancellaPunti(ByVal dtrEt As DataRow) As Boolean
        Execute("DELETE FROM TESPUNTI WHERE codditt = @p0 AND tp_tipork = @p1 AND tp_anno = @p2 AND tp_serie = @p3 AND tp_numdoc = @p4", _
                CLN__STD.NTSCStr(dtrEt("codditt")), CLN__STD.NTSCStr(dtrEt("et_tipork")), CLN__STD.NTSCInt(dtrEt("et_anno")), CLN__STD.TrascodificaSerie(CLN__STD.NTSCStr(dtrEt("et_serie"))), _
                CLN__STD.NTSCInt(dtrEt("et_numcom")))
        Return True
    End Function

    ''' <summary>The return practice of a document (pr_* columns).</summary>
    Public Overridable Function ApriPraticaDiReso(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                  ByVal lNumdoc As Integer) As DataTable
        Return OpenRecordset("SELECT * FROM REPRATRESI WHERE codditt = @p0 AND pr_tipork = @p1 AND pr_anno = @p2 AND pr_serie = @p3 AND pr_numdoc = @p4 ORDER BY pr_progr", _
                             strDitta, strTipork, nAnno, strSerie, lNumdoc)
    End Function

    ''' <summary>Writes the return practice rows as cases of the store.</summary>
    Public Overridable Sub SalvaPraticaDiReso(ByVal dtt As DataTable, ByVal lCodstab As Integer)
        For Each dtr As DataRow In dtt.Rows
            If dtr.RowState <> DataRowState.Deleted Then dtr("pr_codstab") = lCodstab
        Next
        ScriviRighe("REPRATRESI", dtt, "", "")
    End Sub

    ''' <summary>Deletes the return practice of a document.</summary>
    Public Overridable Function CancellaPraticaDiReso(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                      ByVal lNumdoc As Integer) As Boolean
        Execute("DELETE FROM REPRATRESI WHERE codditt = @p0 AND pr_tipork = @p1 AND pr_anno = @p2 AND pr_serie = @p3 AND pr_numdoc = @p4", _
                strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    ''' <summary>The next return practice number of the store (after the highest it has).</summary>
    Public Overridable Function TrovaProgressivoPraticaResoPerPuntoCassa(ByVal strDitta As String, ByVal lCodstab As Integer) As Integer
        Return CLN__STD.NTSCInt(OpenRecordset("SELECT IFNULL(MAX(pr_progr), 0) + 1 FROM REPRATRESI WHERE codditt = @p0 AND pr_codstab = @p1", strDitta, lCodstab).Rows(0)(0))
    End Function

    ''' <summary>
    ''' Writes the movement of gift card dtrEc("ec_matric") for line dtrEc of the document of
    ''' dtrEt: the line's value, net and with VAT.
    ''' </summary>
    Private Sub ScriviMovGift(ByVal dtrEt As DataRow, ByVal dtrEc As DataRow, ByVal oScadenza As Object)
        Dim dQuant As Decimal = CLN__STD.NTSCDec(dtrEc("ec_quant"))
        Execute("INSERT INTO MOVGIFT (codditt, mg_matric, mg_codart, mg_dtmov, mg_dtscad, mg_tipork, mg_anno, mg_serie, mg_numdoc, mg_valore, mg_valoreivato)" & _
                " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)", _
                CLN__STD.NTSCStr(dtrEt("codditt")), CLN__STD.NTSCStr(dtrEc("ec_matric")).Trim, CLN__STD.NTSCStr(dtrEc("ec_codart")), DataDoc(dtrEt), oScadenza, _
                CLN__STD.NTSCStr(dtrEt("et_tipork")), CLN__STD.NTSCInt(dtrEt("et_anno")), CLN__STD.NTSCStr(dtrEt("et_serie")), NumeroDoc(dtrEt), _
                CLN__STD.NTSCDec(dtrEc("ec_prezzo")) * dQuant, CLN__STD.NTSCDec(dtrEc("ec_preziva")) * dQuant)
    End Sub

    ''' <summary>The number of a document's header (et_numdoc), of an order's (et_numord) or of a sale's (et_numcom).</summary>
    Private Function NumeroDoc(ByVal dtrEt As DataRow) As Integer
        For Each strCol As String In {"et_numdoc", "et_numord", "et_numcom"}
            If dtrEt.Table.Columns.Contains(strCol) Then Return CLN__STD.NTSCInt(dtrEt(strCol))
        Next
        Return 0
    End Function

    ''' <summary>The date of a document's header (et_datdoc, et_datord or et_datcom; today when empty).</summary>
    Private Function DataDoc(ByVal dtrEt As DataRow) As Date
        For Each strCol As String In {"et_datdoc", "et_datord", "et_datcom"}
            If dtrEt.Table.Columns.Contains(strCol) AndAlso CLN__STD.NTSCDate(dtrEt(strCol)).Year > 1900 Then Return CLN__STD.NTSCDate(dtrEt(strCol)).Date
        Next
        Return Date.Today
    End Function

End Class
