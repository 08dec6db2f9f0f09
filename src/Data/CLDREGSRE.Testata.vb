''' <summary>
''' Data layer of the sale: order tickets (comande), header settings and till closings.
''' </summary>
Partial Public Class CLDREGSRE

    ''' <summary>Writes the ticket of the DataSet (TESTA, CORPO, REPRATRESI) in state strState ("D" deletes it).</summary>
    Public Overridable Function SalvaComanda(ByVal strDitta As String, ByRef ds As DataSet, ByVal strState As String) As Boolean
        Throw New NotImplementedException("SalvaComanda")
    End Function

    ''' <summary>Reads a ticket into ds: TESTA (tc_*, empty when not found) and CORPO (mc_*).</summary>
    Public Overridable Sub ApriComanda(ByVal strDitta As String, ByVal lNumcom As Integer, ByRef ds As DataSet)
        Throw New NotImplementedException("ApriComanda")
    End Sub

    ''' <summary>Deletes an order ticket once it has been fulfilled.</summary>
    Public Overridable Sub CancellaComanda(ByVal strDitta As String, ByVal lNumcom As Integer, Optional ByVal oTrans As Object = Nothing)
        Throw New NotImplementedException("CancellaComanda")
    End Sub

    ''' <summary>The open tickets of the customer (or of all, for the generic one) in the store.</summary>
    Public Overridable Function CercaComande(ByVal strDitta As String, ByVal lConto As Integer, ByVal lClienteGenerico As Integer, ByVal lCodstab As Integer, _
                                             ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("CercaComande")
    End Function

    ''' <summary>True when the ticket still exists.</summary>
    Public Overridable Function VerificaComandaEsiste(ByVal strDitta As String, ByVal lNumcom As Integer) As Boolean
        Throw New NotImplementedException("VerificaComandaEsiste")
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

    ''' <summary>The accounting year (esercizio) of a date, in nEscomp.</summary>
    Public Overridable Sub EscompFromDate(ByVal strDitta As String, ByVal dtData As Date, ByRef nEscomp As Integer, Optional ByVal oOpzioni As Object = Nothing)
        Throw New NotImplementedException("EscompFromDate")
    End Sub

    ''' <summary>True when the document reason (TABTPBF) is a split-payment one.</summary>
    Public Overridable Function CheckCausaleSplitPaymentFromTpbf(ByVal strDitta As String, ByVal nTipobf As Integer) As Boolean
        Throw New NotImplementedException("CheckCausaleSplitPaymentFromTpbf")
    End Function

    ''' <summary>The till closing of a progressive (cc_dachiu, cc_orachiu, cc_opnome).</summary>
    Public Overridable Sub GetInfoChiusura(ByVal strDitta As String, ByVal lProgchiu As Integer, ByRef dtt As DataTable)
        Throw New NotImplementedException("GetInfoChiusura")
    End Sub

End Class
