''' <summary>
''' Data layer of the retail entities: VAT split, the article lists of the lines and who may
''' authorise a line beyond a retail limit.
''' </summary>
Partial Public Class CLDRECORE

    ''' <summary>The rate of a VAT code of the company (0 when the code is unknown).</summary>
    Protected Function AliquotaIva(ByVal lCodiva As Integer) As Decimal
        Dim dtt As DataTable = OpenRecordset("SELECT tb_aliq FROM TABCIVA WHERE codditt = @p0 AND tb_codciva = @p1", oApp.Ditta, lCodiva)
        If dtt.Rows.Count = 0 Then Return 0
        Return CLN__STD.NTSCDec(dtt.Rows(0)(0))
    End Function

    ''' <summary>Splits a gross amount into net and VAT at the rate of the VAT code, rounded to nDec decimals.</summary>
    Public Overridable Sub Scorporo(ByVal dLordo As Decimal, ByVal lCodiva As Integer, ByRef dImponibile As Decimal, ByRef dIva As Decimal, ByVal nDec As Integer)
        dImponibile = CLN__STD.ArrDbl(dLordo * 100 / (100 + AliquotaIva(lCodiva)), nDec)
        dIva = dLordo - dImponibile
    End Sub

    ''' <summary>The selected article lists that contain the article (rows with tb_codlsar).</summary>
    Public Overridable Function ListeSelezionateContenentiArticolo(ByVal strDitta As String, ByVal strCodart As String, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT DISTINCT lsa_codlsar AS tb_codlsar FROM LISTSAR WHERE codditt = @p0 AND lsa_codart = @p1", strDitta, strCodart)
        Return True
    End Function

    ''' <summary>The operators (ra_opnome, ra_passwd) who may authorise beyond the limit strPers, with their own limit in ra_valore.</summary>
    Public Overridable Function GetAutorizzazioniRetail(ByVal strDitta As String, ByVal strPers As String, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT ra_opnome, ra_passwd, ra_valore FROM RETAILAUT WHERE codditt = @p0 AND ra_pers = @p1", strDitta, strPers)
        Return dtt.Rows.Count > 0
    End Function

End Class
