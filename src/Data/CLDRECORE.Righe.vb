''' <summary>
''' Data layer of the retail entities: VAT split and the article lists of the lines.
''' </summary>
Partial Public Class CLDRECORE

    ''' <summary>Splits a gross amount into net and VAT at the rate of the VAT code, rounded to nDec decimals.</summary>
    Public Overridable Sub Scorporo(ByVal dLordo As Decimal, ByVal lCodiva As Integer, ByRef dImponibile As Decimal, ByRef dIva As Decimal, ByVal nDec As Integer)
        Throw New NotImplementedException("Scorporo")
    End Sub

    ''' <summary>The selected article lists that contain the article (rows with tb_codlsar).</summary>
    Public Overridable Function ListeSelezionateContenentiArticolo(ByVal strDitta As String, ByVal strCodart As String, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("ListeSelezionateContenentiArticolo")
    End Function

End Class
