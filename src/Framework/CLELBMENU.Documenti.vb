' Stock and availability.
Partial Public Class CLELBMENU

    ''' <summary>
    ''' Availability of the article in warehouse nMagaz (phase nFase, or all with bTutteLeFasi; job
    ''' order lCommeca when the article is managed by job, strGescomm "S", or "?" to read it from
    ''' the article): availability = stock + ordered - committed, net availability = availability
    ''' - reserved; last cost, ordered, committed and reserved in the ByRef arguments.
    ''' </summary>
    Public Overridable Function LeggiDisponibilita(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer, _
                                                   ByVal nFase As Integer, ByVal lCommeca As Integer, ByRef dDisponibilita As Decimal, _
                                                   ByRef dDisponibilitaNetta As Decimal, ByRef dUltCost As Decimal, ByVal bTutteLeFasi As Boolean, _
                                                   ByVal strConsOrdini As String, ByVal strTipoDisp As String, ByRef dOrdinato As Decimal, _
                                                   ByRef dImpegnato As Decimal, ByRef dPrenotato As Decimal, ByVal strGescomm As String) As Boolean
        Try
            If strGescomm = "?" Then
                Dim dttArt As DataTable = Nothing
                If ocldBase.ValCodiceDb(strCodart, strDitta, "ARTICO", "S", "", dttArt) Then strGescomm = NTSCStr(dttArt.Rows(0)("ar_gescomm"))
            End If
            Dim dtrPro As DataRow = Progressivi(strDitta, strCodart, nMagaz, If(bTutteLeFasi, -1, nFase), If(strGescomm = "S" AndAlso lCommeca <> 0, lCommeca, -1), Nothing)
            dOrdinato = NTSCDec(dtrPro("ordin"))
            dImpegnato = NTSCDec(dtrPro("impeg"))
            dPrenotato = NTSCDec(dtrPro("prenot"))
            dUltCost = NTSCDec(dtrPro("ultcos"))
            dDisponibilita = NTSCDec(dtrPro("esist")) + dOrdinato - dImpegnato
            dDisponibilitaNetta = dDisponibilita - dPrenotato
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stock of the article in warehouse nMagaz for job order lCommeca and phase nFase; ordered,
    ''' committed and reserved in the ByRef arguments. Stock is not kept by lot or location, so
    ''' lLotto and strUbicaz (0 and blank from the callers) select nothing further.
    ''' </summary>
    Public Overridable Function TrovaEsistDaXpro(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer, _
                                                 ByVal lCommeca As Integer, ByVal lLotto As Integer, ByVal nFase As Integer, _
                                                 ByVal strUbicaz As String, ByRef dOrdinato As Decimal, ByRef dImpegnato As Decimal, _
                                                 ByRef dPrenotato As Decimal) As Decimal
        Return EsistenzaCommessa(strDitta, strCodart, nMagaz, Nothing, lCommeca, nFase, dOrdinato, dImpegnato, dPrenotato)
    End Function

    ''' <summary>As TrovaEsistDaXpro, for one size strTctaglia of the article.</summary>
    Public Overridable Function TrovaEsistDaXproTC(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer, _
                                                   ByVal strTctaglia As String, ByVal lCommeca As Integer, ByVal lLotto As Integer, _
                                                   ByVal nFase As Integer, ByVal strUbicaz As String, ByRef dOrdinato As Decimal, _
                                                   ByRef dImpegnato As Decimal, ByRef dPrenotato As Decimal) As Decimal
        Return EsistenzaCommessa(strDitta, strCodart, nMagaz, strTctaglia, lCommeca, nFase, dOrdinato, dImpegnato, dPrenotato)
    End Function

    Private Function EsistenzaCommessa(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer, ByVal strTctaglia As String, _
                                       ByVal lCommeca As Integer, ByVal nFase As Integer, ByRef dOrdinato As Decimal, _
                                       ByRef dImpegnato As Decimal, ByRef dPrenotato As Decimal) As Decimal
        Try
            Dim dtrPro As DataRow = Progressivi(strDitta, strCodart, nMagaz, nFase, lCommeca, strTctaglia)
            dOrdinato = NTSCDec(dtrPro("ordin"))
            dImpegnato = NTSCDec(dtrPro("impeg"))
            dPrenotato = NTSCDec(dtrPro("prenot"))
            Return NTSCDec(dtrPro("esist"))
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The stock figures (esist, ordin, impeg, prenot, ultcos) of an article in a warehouse, summed
    ''' over the phases, job orders and sizes not asked for (phase or job -1, size Nothing).
    ''' </summary>
    Private Function Progressivi(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer, ByVal nFase As Integer, _
                                 ByVal lCommeca As Integer, ByVal strTctaglia As String) As DataRow
        Dim strSQL As String = "SELECT COALESCE(SUM(ap_esist), 0) AS esist, COALESCE(SUM(ap_ordin), 0) AS ordin, COALESCE(SUM(ap_impeg), 0) AS impeg," & _
                               " COALESCE(SUM(ap_prenot), 0) AS prenot, COALESCE(MAX(ap_ultcos), 0) AS ultcos FROM ARTPRO" & _
                               " WHERE codditt = @p0 AND ap_codart = @p1 AND ap_magaz = @p2"
        If nFase <> -1 Then strSQL &= " AND ap_fase = @p3"
        If lCommeca <> -1 Then strSQL &= " AND ap_commeca = @p4"
        If strTctaglia IsNot Nothing Then strSQL &= " AND ap_tctaglia = @p5"
        Return ocldBase.OpenRecordset(strSQL, strDitta, strCodart, nMagaz, nFase, lCommeca, strTctaglia).Rows(0)
    End Function

    ''' <summary>
    ''' The units of measure of the article (primary, secondary, pack, by measures), each once,
    ''' separated by ";"; empty for an unknown article.
    ''' </summary>
    Public Overridable Function TrovaArticoUnMis(ByVal strDitta As String, ByVal strCodart As String) As String
        Dim dttArt As DataTable = Nothing
        If Not ocldBase.ValCodiceDb(strCodart, strDitta, "ARTICO", "S", "", dttArt) Then Return ""
        Dim lstUnmis As New List(Of String)
        For Each strCol As String In {"ar_unmis", "ar_unmis2", "ar_confez2", "ar_um4"}
            Dim strUnmis As String = NTSCStr(dttArt.Rows(0)(strCol)).Trim
            If strUnmis <> "" AndAlso Not lstUnmis.Contains(strUnmis) Then lstUnmis.Add(strUnmis)
        Next
        Return String.Join(";", lstUnmis)
    End Function

End Class
