' Stock and availability.
Partial Public Class CLELBMENU

    ''' <summary>
    ''' Availability of the article in warehouse nMagaz (phase nFase, job order lCommeca), with
    ''' net availability, last cost, ordered, committed and reserved quantities.
    ''' </summary>
    Public Overridable Function LeggiDisponibilita(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer, _
                                                   ByVal nFase As Integer, ByVal lCommeca As Integer, ByRef dDisponibilita As Decimal, _
                                                   ByRef dDisponibilitaNetta As Decimal, ByRef dUltCost As Decimal, ByVal bTutteLeFasi As Boolean, _
                                                   ByVal strConsOrdini As String, ByVal strTipoDisp As String, ByRef dOrdinato As Decimal, _
                                                   ByRef dImpegnato As Decimal, ByRef dPrenotato As Decimal, ByVal strGescomm As String) As Boolean
        Throw New NotImplementedException("LeggiDisponibilita")
    End Function

    ''' <summary>Stock of the article in warehouse nMagaz for job order lCommeca; ordered, committed and reserved in the ByRef arguments.</summary>
    Public Overridable Function TrovaEsistDaXpro(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer, _
                                                 ByVal lCommeca As Integer, ByVal lLotto As Integer, ByVal nFase As Integer, _
                                                 ByVal strUbicaz As String, ByRef dOrdinato As Decimal, ByRef dImpegnato As Decimal, _
                                                 ByRef dPrenotato As Decimal) As Decimal
        Throw New NotImplementedException("TrovaEsistDaXpro")
    End Function

    ''' <summary>As TrovaEsistDaXpro, for one size strTctaglia of the article.</summary>
    Public Overridable Function TrovaEsistDaXproTC(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer, _
                                                   ByVal strTctaglia As String, ByVal lCommeca As Integer, ByVal lLotto As Integer, _
                                                   ByVal nFase As Integer, ByVal strUbicaz As String, ByRef dOrdinato As Decimal, _
                                                   ByRef dImpegnato As Decimal, ByRef dPrenotato As Decimal) As Decimal
        Throw New NotImplementedException("TrovaEsistDaXproTC")
    End Function

    ''' <summary>The units of measure of the article.</summary>
    Public Overridable Function TrovaArticoUnMis(ByVal strDitta As String, ByVal strCodart As String) As String
        Throw New NotImplementedException("TrovaArticoUnMis")
    End Function

End Class
