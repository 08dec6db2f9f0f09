''' <summary>
''' Data layer of the sale: cash register printing and receipt numbers.
''' </summary>
Partial Public Class CLDREGSRE

    ''' <summary>The condition selecting the document for the register export profile.</summary>
    Public Overridable Function GetWhereStampaRegCassa(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                       ByVal lNumdoc As Integer) As String
        Throw New NotImplementedException("GetWhereStampaRegCassa")
    End Function

    ''' <summary>The saved lines of a document (mm_* columns), in a table named "Tab1".</summary>
    Public Overridable Function CaricaRigheDocumento(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                     ByVal lNumdoc As Integer) As DataTable
        Throw New NotImplementedException("CaricaRigheDocumento")
    End Function

    ''' <summary>Writes the receipt date, time (hh.mm) and number on the saved document of the header row.</summary>
    Public Overridable Function AggiornaDataNumeroSco(ByVal strDitta As String, ByVal dtrEt As DataRow, ByVal dtDatsco As Date, ByVal dOrasco As Decimal, _
                                                      ByVal lNumsco As Integer) As Boolean
        Throw New NotImplementedException("AggiornaDataNumeroSco")
    End Function

    ''' <summary>Writes the receipt number on the saved document of the header row.</summary>
    Public Overridable Function AggiornaNumSco(ByVal strDitta As String, ByVal dtrEt As DataRow, ByVal lNumsco As Integer) As Boolean
        Throw New NotImplementedException("AggiornaNumSco")
    End Function

    ''' <summary>Sets the payment code given by the POS on the first ("") or second ("2") payment of the document.</summary>
    Public Overridable Sub AggiornaPagamentoDaPOS(ByVal oDoc As NTSDoc, ByVal strIndice As String, ByVal lCodpaga As Integer)
        Throw New NotImplementedException("AggiornaPagamentoDaPOS")
    End Sub

End Class
