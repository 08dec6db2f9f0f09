' Stand-in for the credit and unpaid-bills check of the surrounding program (not part of this
' project): CLECGDCST, the check, and CLE__DCST, the parameters it reads and the answer it
' writes. Only the members CLEREGSRE uses. Esegui checks the customer's data in the database:
' its block code (an_blocco) and its credit limit (an_fido) against its open documents.

''' <summary>
''' Parameters of the credit and unpaid-bills check for one customer and document, and its
''' answer (bClienteBloccatoOut).
''' </summary>
Public Class CLE__DCST
    Public lConto As Integer
    ''' <summary>Accounting year of the document date.</summary>
    Public nEscomp As Integer
    Public strData As String = ""
    Public bControllaFido As Boolean
    Public bControllaInsoluti As Boolean
    Public bStatPagamenti As Boolean
    ''' <summary>Lines of the document being checked (with ec_numdoc).</summary>
    Public dttMmtrans As DataTable = New DataTable
    ''' <summary>Amount of the current document, added to the customer's exposure.</summary>
    Public dImpOdierno As Decimal
    ''' <summary>The document already exists (it is being changed).</summary>
    Public bOpendoc As Boolean
    Public strTipork As String = ""
    Public nAnno As Integer
    Public strSerie As String = ""
    Public lNumdoc As Integer
    ''' <summary>Block the customer when the check fails (otherwise only report).</summary>
    Public bBlocca As Boolean
    Public bVisForm As Boolean
    Public bVismess As Boolean
    ''' <summary>Answer: the customer is blocked.</summary>
    Public bClienteBloccatoOut As Boolean
End Class

''' <summary>
''' Credit and unpaid-bills check: runs on the parameters in oDcst and writes the answer there.
''' </summary>
Public Class CLECGDCST
    Inherits CLE__BASN

    Public oDcst As CLE__DCST = Nothing

    Public Overridable Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbmenu As Object, _
                                     Optional ByVal strTabella As String = "", Optional ByVal bRemoting As Boolean = False, _
                                     Optional ByVal strRemoteServer As String = "", Optional ByVal strRemotePort As String = "") As Boolean
        Try
            If Not InitBase(App, oScriptEngine) Then Return False
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the check for oDcst.lConto. The customer is over its credit limit when an_blocco is
    ''' "F" or, with an_fido set, when what its documents in TESTMAG leave to pay (credit notes
    ''' subtract, the document being changed is left out) plus dImpOdierno exceeds an_fido; it
    ''' has unpaid bills when an_blocco is "I" or "R". Either is reported (bVismess) and, with
    ''' bBlocca, blocks the customer (bClienteBloccatoOut).
    ''' </summary>
    Public Overridable Function Esegui(ByVal strDitta As String) As Boolean
        Try
            With oDcst
                .bClienteBloccatoOut = False
                Dim dtt As DataTable = Nothing
                If Not ocldBase.ValCodiceDb(.lConto.ToString, strDitta, "ANAGRA", "N", "", dtt) Then Return True
                Dim strBlocco As String = NTSCStr(dtt.Rows(0)("an_blocco"))
                Dim dFido As Decimal = NTSCDec(dtt.Rows(0)("an_fido"))
                Dim strMsg As String = ""
                If .bControllaInsoluti AndAlso (strBlocco = "I" OrElse strBlocco = "R") Then
                    strMsg = oApp.Tr(Me, 0, "Il cliente |" & .lConto & "| ha degli insoluti.")
                ElseIf .bControllaFido AndAlso strBlocco = "F" Then
                    strMsg = oApp.Tr(Me, 0, "Il cliente |" & .lConto & "| è fuori fido.")
                ElseIf .bControllaFido AndAlso dFido > 0 Then
                    dtt = ocldBase.OpenRecordset("SELECT SUM(CASE WHEN tm_tipork = 'N' THEN -1 ELSE 1 END * (tm_totdoc - tm_abbuono - tm_pagato - tm_pagato2))" & _
                                                 " FROM TESTMAG WHERE codditt = @p0 AND tm_conto = @p1" & _
                                                 " AND NOT (@p2 = 1 AND tm_tipork = @p3 AND tm_anno = @p4 AND tm_serie = @p5 AND tm_numdoc = @p6)", _
                                                 strDitta, .lConto, If(.bOpendoc, 1, 0), .strTipork, .nAnno, .strSerie, .lNumdoc)
                    Dim dEsposizione As Decimal = NTSCDec(dtt.Rows(0)(0)) + .dImpOdierno
                    If dEsposizione > dFido Then
                        strMsg = oApp.Tr(Me, 0, "Il cliente |" & .lConto & "| supera il fido di |" & dFido & "|: esposizione |" & dEsposizione & "|.")
                    End If
                End If
                If strMsg = "" Then Return True
                If .bVismess Then ThrowRemoteEvent(New NTSEventArgs("", strMsg))
                .bClienteBloccatoOut = .bBlocca
            End With
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

End Class
