''' <summary>
''' Data layer of the sale: article codes, barcodes, lookup tables and prices of the lines.
''' </summary>
Partial Public Class CLDREGSRE

    ''' <summary>The BARCODE rows of a scanned code (bc_code, bc_codart).</summary>
    Public Overridable Function VerificaBarcode(ByVal strDitta As String, ByVal strBarcode As String, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("VerificaBarcode")
    End Function

    ''' <summary>The weight barcode patterns (Q placeholders) matching a 13-digit scan, in a fresh table.</summary>
    Public Overridable Function BarcodePeso(ByVal strDitta As String, ByVal strBarcode As String, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("BarcodePeso")
    End Function

    ''' <summary>The value barcode patterns (V placeholders) matching a 13-digit scan, in a fresh table.</summary>
    Public Overridable Function BarcodeValore(ByVal strDitta As String, ByVal strBarcode As String, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("BarcodeValore")
    End Function

    ''' <summary>The handling unit (UdC) of a scanned code, with its article in mp_codart.</summary>
    Public Overridable Function VerificaUdC(ByVal strDitta As String, ByVal strCodice As String, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("VerificaUdC")
    End Function

    ''' <summary>The article (ar_* columns) of a supplier article code.</summary>
    Public Overridable Function VerificaCodarfo(ByVal strDitta As String, ByVal strCodarfo As String, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("VerificaCodarfo")
    End Function

    ''' <summary>The VAT on a net amount at the rate of the VAT code, rounded to nDec decimals.</summary>
    Public Overridable Function CalcolaIva(ByVal dImponibile As Decimal, ByVal lCodiva As Integer, ByVal nDec As Integer) As Decimal
        Throw New NotImplementedException("CalcolaIva")
    End Function

    ''' <summary>True when promotions for the article are valid on the date.</summary>
    Public Overridable Function VerificaPresenzaPromozioni(ByVal strDitta As String, ByVal strCodart As String, ByVal strData As String) As Boolean
        Throw New NotImplementedException("VerificaPresenzaPromozioni")
    End Function

    ''' <summary>The components of a kit article (ak_codfigli, ak_desfigli, ak_unmis, ak_ump, ak_quant).</summary>
    Public Overridable Function GetArticoFigliKit(ByVal strDitta As String, ByVal strCodart As String, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("GetArticoFigliKit")
    End Function

    ''' <summary>All the VAT codes (TABCIVA), with no company.</summary>
    Public Overridable Sub GetTabciva(ByRef dtt As DataTable)
        Throw New NotImplementedException("GetTabciva")
    End Sub

    ''' <summary>The sales counter-entries (TABCOVE) of the company.</summary>
    Public Overridable Sub GetTabcove(ByVal strDitta As String, ByRef dtt As DataTable)
        Throw New NotImplementedException("GetTabcove")
    End Sub

    ''' <summary>The cost centres (TABCENA) of the company.</summary>
    Public Overridable Sub GetTabcena(ByVal strDitta As String, ByRef dtt As DataTable)
        Throw New NotImplementedException("GetTabcena")
    End Sub

    ''' <summary>The warehouses (TABMAGA) of the company, with their store in tb_codstab.</summary>
    Public Overridable Sub GetTabmaga(ByVal strDitta As String, ByRef dtt As DataTable)
        dtt = OpenRecordset("SELECT * FROM TABMAGA WHERE codditt = @p0 ORDER BY tb_codmaga", strDitta)
    End Sub

    ''' <summary>The quantity of an order line, in dQta.</summary>
    Public Overridable Sub GetQtaOrdine(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                        ByVal lNumord As Integer, ByVal lRiga As Integer, ByRef dQta As Decimal)
        Throw New NotImplementedException("GetQtaOrdine")
    End Sub

    ''' <summary>
    ''' The discounts (SCON) and price lists (LIST) of the article for the customer of the header,
    ''' filtered by register and, unless bAltriNegozi, by this shop.
    ''' </summary>
    Public Overridable Function CompilaGriglia(ByVal strDitta As String, ByVal dtrEt As DataRow, ByVal dtrEc As DataRow, ByVal lCodrere As Integer, _
                                               ByVal bAltriNegozi As Boolean, ByRef dsOut As DataSet) As Boolean
        Throw New NotImplementedException("CompilaGriglia")
    End Function

    ''' <summary>The unit price of the article in the price list used for markup and margin.</summary>
    Public Overridable Function RitornaPrezzoPerCalcoloRic_Marg(ByVal strDitta As String, ByVal strCodart As String, ByVal lConto As Integer, ByVal lCoddest As Integer, _
                                                                ByVal nListino As Integer, ByVal nValuta As Integer, ByVal nMagaz As Integer, ByVal strData As String, _
                                                                ByVal dQuant As Decimal, ByVal nFase As Integer, ByVal strUmp As String) As Decimal
        Throw New NotImplementedException("RitornaPrezzoPerCalcoloRic_Marg")
    End Function

End Class
