''' <summary>
''' Data layer of the sale: document search and updates of saved documents.
''' </summary>
Partial Public Class CLDREGSRE

    ''' <summary>The documents matching the filters (customer, dates, number, kinds, operator, PC, receipt, store).</summary>
    Public Overridable Function CercaDoc(ByVal strDitta As String, ByVal lCliente As Integer, ByVal dtDaData As Date, ByVal dtAData As Date, _
                                         ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, _
                                         ByVal bBollaMov As Boolean, ByVal bComanda As Boolean, ByVal bCorrispettivo As Boolean, ByVal bDDT As Boolean, _
                                         ByVal bFattRicFis As Boolean, ByVal bFattura As Boolean, ByVal bImpClie As Boolean, ByVal bNotaAcc As Boolean, _
                                         ByVal bPreventivo As Boolean, ByVal bRicFisc As Boolean, ByVal bSoloOperatCorrente As Boolean, _
                                         ByVal strNomePc As String, ByVal nNumSco As Integer, ByVal lCodstab As Integer, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("CercaDoc")
    End Function

    ''' <summary>Marks the quotes listed in dttPreventivo (anno, serie, num) as taken over by the document.</summary>
    Public Overridable Function AggPreventivo(ByVal strDitta As String, ByVal dttPreventivo As DataTable, ByVal dttEtDoc As DataTable) As Boolean
        Throw New NotImplementedException("AggPreventivo")
    End Function

    ''' <summary>The final stock of the article in the warehouse (ar_stainv and the ap_ quantities).</summary>
    Public Overridable Function ChekEsistenzaFinale(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal nMagaz As Integer, _
                                                    ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("ChekEsistenzaFinale")
    End Function

    ''' <summary>The final stock of a size of the article in the warehouse.</summary>
    Public Overridable Function ChekEsistenzaFinaleTC(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal strTaglia As String, _
                                                      ByVal nMagaz As Integer, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("ChekEsistenzaFinaleTC")
    End Function

    ''' <summary>The progressive of the cash movement of a document.</summary>
    Public Overridable Function ProgrMovCassaDaDoc(ByVal oDoc As NTSDoc) As Integer
        Throw New NotImplementedException("ProgrMovCassaDaDoc")
    End Function

    ''' <summary>Stamps today as the date the customer's data were last updated.</summary>
    Public Overridable Function AggiornaDataDatiClie(ByVal strDitta As String, ByVal lConto As Integer) As Boolean
        Throw New NotImplementedException("AggiornaDataDatiClie")
    End Function

    ''' <summary>The button layout of the store and register.</summary>
    Public Overridable Function CaricaConfigurazionePulsanti(ByVal strDitta As String, ByVal lCodstab As Integer, ByVal lCodrere As Integer) As DataTable
        Throw New NotImplementedException("CaricaConfigurazionePulsanti")
    End Function

    ''' <summary>Every size table (TABTAGL, tb_dest01..24).</summary>
    Public Overridable Function CaricaTaglie(ByVal strDitta As String, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("CaricaTaglie")
    End Function

    ''' <summary>The receipt data of a saved document (tm_numsco).</summary>
    Public Overridable Function CheckScontrinoStampato(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                       ByVal lNumdoc As Integer, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("CheckScontrinoStampato")
    End Function

    ''' <summary>Sets the printed flag on a saved document.</summary>
    Public Overridable Sub AggiornaFlagStampato(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer)
        Throw New NotImplementedException("AggiornaFlagStampato")
    End Sub

End Class
