''' <summary>
''' Data layer of the sale: orders, advances and article lists taken into the document.
''' </summary>
Partial Public Class CLDREGSRE

    ''' <summary>The header of an order.</summary>
    Public Overridable Function GetTestord(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                           ByVal lNumord As Integer, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("GetTestord")
    End Function

    ''' <summary>The lines of an order (lRiga 0 = all, mo_* with ar_codiva) and their size rows.</summary>
    Public Overridable Function GetMovord(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                          ByVal lNumord As Integer, ByVal lRiga As Integer, ByRef dttRighe As DataTable, ByRef dttTC As DataTable) As Boolean
        Throw New NotImplementedException("GetMovord")
    End Function

    ''' <summary>The saved lines of a document that fulfil order lines (mm_ortipo, mm_oranno, ..., mm_salcon).</summary>
    Public Overridable Function GetOrdiniEvasiDaMovmag(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                       ByVal lNumdoc As Integer, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("GetOrdiniEvasiDaMovmag")
    End Function

    ''' <summary>The headers of the customer's orders still to fulfil.</summary>
    Public Overridable Function CercaTestateDaEvadere(ByVal strDitta As String, ByVal lConto As Integer, ByVal bSoloRigheAttive As Boolean, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("CercaTestateDaEvadere")
    End Function

    ''' <summary>The customer's order lines still to fulfil (with the size quantities when bModTCO).</summary>
    Public Overridable Function CercaRigheDaEvadere(ByVal strDitta As String, ByVal bModTCO As Boolean, ByVal lConto As Integer, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("CercaRigheDaEvadere")
    End Function

    ''' <summary>The customer's open advance documents up to the date.</summary>
    Public Overridable Function CercaAcconti(ByVal strDitta As String, ByVal lConto As Integer, ByVal strScorpo As String, ByVal lCommeca As Integer, _
                                             ByVal strData As String, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("CercaAcconti")
    End Function

    ''' <summary>True when the customer has an open advance document.</summary>
    Public Overridable Function EsisteAcconto(ByVal strDitta As String, ByVal lConto As Integer, ByVal strScorpo As String, ByVal lCommeca As Integer) As Boolean
        Throw New NotImplementedException("EsisteAcconto")
    End Function

    ''' <summary>The first line of an advance document (counter-entry, mm_flstat).</summary>
    Public Overridable Function GetContropAccontiPrimaRiga(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                           ByVal lNumdoc As Integer, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("GetContropAccontiPrimaRiga")
    End Function

    ''' <summary>The articles of a selected article list (lsa_* columns).</summary>
    Public Overridable Function ArticoliInListaSelezionata(ByVal strDitta As String, ByVal lLista As Integer, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("ArticoliInListaSelezionata")
    End Function

    ''' <summary>Deletes a selected article list.</summary>
    Public Overridable Sub CancellaLista(ByVal strDitta As String, ByVal lLista As Integer)
        Throw New NotImplementedException("CancellaLista")
    End Sub

    ''' <summary>The store of a cash point (TABREPC, through its register).</summary>
    Public Overridable Function RitornaStabilimentoDaPuntoCassa(ByVal strDitta As String, ByVal strCodrepc As String) As Integer
        Throw New NotImplementedException("RitornaStabilimentoDaPuntoCassa")
    End Function

End Class
