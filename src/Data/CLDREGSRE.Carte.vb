''' <summary>
''' Data layer of the sale: gift cards, vouchers, prepaid and loyalty cards, return practices.
''' </summary>
Partial Public Class CLDREGSRE

    ''' <summary>The movements of a voucher (mg_* columns).</summary>
    Public Overridable Function VerificaBuono(ByVal strDitta As String, ByVal strMatric As String, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("VerificaBuono")
    End Function

    ''' <summary>The movements of a gift card (mg_* columns); none when it was never sold.</summary>
    Public Overridable Function ValidaGiftCard(ByVal strDitta As String, ByVal strMatric As String, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("ValidaGiftCard")
    End Function

    ''' <summary>The VAT code of the document that issued a voucher (0 when none).</summary>
    Public Overridable Function DeterminaIVABuono(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                  ByVal lNumdoc As Integer) As Integer
        Throw New NotImplementedException("DeterminaIVABuono")
    End Function

    ''' <summary>Records the sale (activation) of the gift cards of a saved document.</summary>
    Public Overridable Function AttivaGiftCard(ByVal dttEt As DataTable, ByVal dttEc As DataTable) As Boolean
        Throw New NotImplementedException("AttivaGiftCard")
    End Function

    ''' <summary>Records the use of the gift cards and vouchers of the lines on a saved document.</summary>
    Public Overridable Function ConsumaGiftCard(ByVal dttEt As DataTable, ByVal dtrGift() As DataRow) As Boolean
        Throw New NotImplementedException("ConsumaGiftCard")
    End Function

    ''' <summary>Deletes the gift card movements of a document.</summary>
    Public Overridable Function CancellaMovGiftCard(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                    ByVal lNumdoc As Integer, Optional ByVal oTrans As Object = Nothing) As Boolean
        Execute("DELETE FROM MOVGIFT WHERE codditt = @p0 AND mg_tipork = @p1 AND mg_anno = @p2 AND mg_serie = @p3 AND mg_numdoc = @p4 AND mg_codtes = 0", _
                strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    ''' <summary>
    ''' Charges the prepaid card with what the saved document (header et_, number et_numdoc) pays by
    ''' it, replacing an earlier charge of the same document (True when there is no card).
    ''' </summary>
    Public Overridable Function ScalaTesseraPrepagata(ByVal strDitta As String, ByVal dttEt As DataTable, ByVal lTessera As Integer) As Boolean
        If lTessera = 0 Then Return True
        With dttEt.Rows(0)
            AnnullaPagamentiTesseraPrepagata(strDitta, CLN__STD.NTSCStr(.Item("et_tipork")), CLN__STD.NTSCInt(.Item("et_anno")), CLN__STD.NTSCStr(.Item("et_serie")), CLN__STD.NTSCInt(.Item("et_numdoc")))
            ' What the payments of type "T" (prepaid card) collect is taken off the card.
            Dim dImporto As Decimal = 0
            For Each strPag As String In {"", "2"}
                Dim dtt As DataTable = OpenRecordset("SELECT tb_tipincecr FROM TABPAGA WHERE codditt = @p0 AND tb_codpaga = @p1", strDitta, CLN__STD.NTSCInt(.Item("et_codpaga" & strPag)))
                If dtt.Rows.Count > 0 AndAlso CLN__STD.NTSCStr(dtt.Rows(0)(0)) = "T" Then dImporto += CLN__STD.NTSCDec(.Item("et_pagato" & strPag))
            Next
            If dImporto = 0 Then Return True
            Execute("INSERT INTO MOVGIFT (codditt, mg_codtes, mg_tipork, mg_anno, mg_serie, mg_numdoc, mg_valoreivato) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", _
                    strDitta, lTessera, CLN__STD.NTSCStr(.Item("et_tipork")), CLN__STD.NTSCInt(.Item("et_anno")), CLN__STD.NTSCStr(.Item("et_serie")), CLN__STD.NTSCInt(.Item("et_numdoc")), -dImporto)
        End With
        Return True
    End Function

    ''' <summary>Cancels the prepaid card payments of a document.</summary>
    Public Overridable Function AnnullaPagamentiTesseraPrepagata(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                                 ByVal lNumdoc As Integer) As Boolean
        Execute("DELETE FROM MOVGIFT WHERE codditt = @p0 AND mg_tipork = @p1 AND mg_anno = @p2 AND mg_serie = @p3 AND mg_numdoc = @p4 AND mg_codtes <> 0", _
                strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    ''' <summary>The movements of the prepaid card booked by a document (mg_valoreivato).</summary>
    Public Overridable Sub ValoreTessereNelDocumento(ByVal strDitta As String, ByVal lCodtes As Integer, ByVal strTipork As String, ByVal nAnno As Integer, _
                                                     ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dtt As DataTable)
        Throw New NotImplementedException("ValoreTessereNelDocumento")
    End Sub

    ''' <summary>The card operation type used for top-ups.</summary>
    Public Overridable Function CercaTipoOperazioneRicaricaTessera(ByVal strDitta As String) As Integer
        Throw New NotImplementedException("CercaTipoOperazioneRicaricaTessera")
    End Function

    ''' <summary>Links a card movement to the document that made it.</summary>
    Public Overridable Sub AggiornaRiferimentiDocSuMovgift(ByVal strDitta As String, ByVal lProgr As Integer, ByVal strTipork As String, ByVal nAnno As Integer, _
                                                          ByVal strSerie As String, ByVal lNumdoc As Integer)
        Throw New NotImplementedException("AggiornaRiferimentiDocSuMovgift")
    End Sub

    ''' <summary>The loyalty points booked by a document (column punti).</summary>
    Public Overridable Sub PuntiCollegati(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                          ByVal lNumdoc As Integer, ByRef dtt As DataTable)
        dtt = OpenRecordset("SELECT SUM(tp_punti) AS punti FROM TESPUNTI WHERE codditt = @p0 AND tp_tipork = @p1 AND tp_anno = @p2 AND tp_serie = @p3 AND tp_numdoc = @p4" & _
                            " HAVING COUNT(*) > 0", strDitta, strTipork, nAnno, strSerie, lNumdoc)
    End Sub

    ''' <summary>Books the points used by the document of the header row.</summary>
    Public Overridable Function SalvaPunti(ByVal dtrEt As DataRow, ByVal strSerie As String) As Boolean
        Throw New NotImplementedException("SalvaPunti")
    End Function

    ''' <summary>Cancels the points booked by the document of the header row.</summary>
    Public Overridable Function CancellaPunti(ByVal dtrEt As DataRow) As Boolean
        With dtrEt
            Execute("DELETE FROM TESPUNTI WHERE codditt = @p0 AND tp_tipork = @p1 AND tp_anno = @p2 AND tp_serie = @p3 AND tp_numdoc = @p4", _
                    CLN__STD.NTSCStr(.Item("codditt")), CLN__STD.NTSCStr(.Item("et_tipork")), CLN__STD.NTSCInt(.Item("et_anno")), CLN__STD.NTSCStr(.Item("et_serie")), CLN__STD.NTSCInt(.Item("et_numcom")))
        End With
        Return True
    End Function

    ''' <summary>The return practice of a document (pr_* columns).</summary>
    Public Overridable Function ApriPraticaDiReso(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                  ByVal lNumdoc As Integer) As DataTable
        Return OpenRecordset("SELECT * FROM REPRATRESI WHERE codditt = @p0 AND pr_tipork = @p1 AND pr_anno = @p2 AND pr_serie = @p3 AND pr_numdoc = @p4", _
                             strDitta, strTipork, nAnno, strSerie, lNumdoc)
    End Function

    ''' <summary>Writes the return practice rows for the store.</summary>
    Public Overridable Sub SalvaPraticaDiReso(ByVal dtt As DataTable, ByVal lCodstab As Integer)
        Throw New NotImplementedException("SalvaPraticaDiReso")
    End Sub

    ''' <summary>Deletes the return practice of a document.</summary>
    Public Overridable Function CancellaPraticaDiReso(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                      ByVal lNumdoc As Integer) As Boolean
        Execute("DELETE FROM REPRATRESI WHERE codditt = @p0 AND pr_tipork = @p1 AND pr_anno = @p2 AND pr_serie = @p3 AND pr_numdoc = @p4", _
                strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    ''' <summary>The next return practice number of the store.</summary>
    Public Overridable Function TrovaProgressivoPraticaResoPerPuntoCassa(ByVal strDitta As String, ByVal lCodstab As Integer) As Integer
        Throw New NotImplementedException("TrovaProgressivoPraticaResoPerPuntoCassa")
    End Function

End Class
