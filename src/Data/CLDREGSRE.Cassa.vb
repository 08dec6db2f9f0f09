''' <summary>
''' Data layer of the sale: cash register printing and receipt numbers.
''' </summary>
Partial Public Class CLDREGSRE

    ''' <summary>
    ''' The condition selecting the saved document's lines (MOVMAG) for the register export
    ''' profile, which runs it as its own query.
    ''' </summary>
    Public Overridable Function GetWhereStampaRegCassa(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                       ByVal lNumdoc As Integer) As String
        Return "codditt = " & CLN__STD.CStrSQL(strDitta) & " AND mm_tipork = " & CLN__STD.CStrSQL(strTipork) & _
               " AND mm_anno = " & nAnno.ToString & " AND mm_serie = " & CLN__STD.CStrSQL(strSerie) & _
               " AND mm_numdoc = " & lNumdoc.ToString
    End Function

    ''' <summary>The saved lines of a document (mm_* columns), in a table named "Tab1".</summary>
    Public Overridable Function CaricaRigheDocumento(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                     ByVal lNumdoc As Integer) As DataTable
        Dim dtt As DataTable = OpenRecordset("SELECT * FROM MOVMAG WHERE codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4 ORDER BY mm_riga", _
                                             strDitta, strTipork, nAnno, strSerie, lNumdoc)
        dtt.TableName = "Tab1"
        Return dtt
    End Function

    ''' <summary>Writes the receipt date, time (hh.mm) and number on the saved document of the header row.</summary>
    Public Overridable Function AggiornaDataNumeroSco(ByVal strDitta As String, ByVal dtrEt As DataRow, ByVal dtDatsco As Date, ByVal dOrasco As Decimal, _
                                                      ByVal lNumsco As Integer) As Boolean
        Dim arChiave() As Object = {strDitta, CLN__STD.NTSCStr(dtrEt("et_tipork")), CLN__STD.NTSCInt(dtrEt("et_anno")), _
                                    CLN__STD.NTSCStr(dtrEt("et_serie")), CLN__STD.NTSCInt(dtrEt("et_numcom")), _
                                    lNumsco, dtDatsco, dOrasco}
        If Execute("UPDATE TESTMAGC SET tm_numsco = @p5, tm_datsco = @p6, tm_orasco = @p7 WHERE codditt = @p0 AND tm_tipork = @p1" & _
                   " AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4", arChiave) = 0 Then
            Execute("INSERT INTO TESTMAGC (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_numsco, tm_datsco, tm_orasco)" & _
                    " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)", arChiave)
        End If
        Return True
    End Function

    ''' <summary>Writes the receipt number on the saved document of the header row, dated now.</summary>
    Public Overridable Function AggiornaNumSco(ByVal strDitta As String, ByVal dtrEt As DataRow, ByVal lNumsco As Integer) As Boolean
        Dim dtOra As Date = Now
        Return AggiornaDataNumeroSco(strDitta, dtrEt, dtOra.Date, dtOra.Hour + CDec(dtOra.Minute) / 100, lNumsco)
    End Function

    ''' <summary>Sets the payment code given by the POS on the first ("") or second ("2") payment of the document.</summary>
    Public Overridable Sub AggiornaPagamentoDaPOS(ByVal oDoc As NTSDoc, ByVal strIndice As String, ByVal lCodpaga As Integer)
        Execute("UPDATE TESTMAG SET " & If(strIndice = "2", "tm_codpaga2", "tm_codpaga") & " = @p5 WHERE codditt = @p0 AND tm_tipork = @p1" & _
                " AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4", _
                oDoc.strDitta, oDoc.strTipork, oDoc.nAnno, oDoc.strSerie, oDoc.lNumdoc, lCodpaga)
    End Sub

End Class
