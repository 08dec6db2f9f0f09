' Stand-in for the credit and unpaid-bills check of the surrounding program (not part of this
' project): CLECGDCST, the check, and CLE__DCST, the parameters it reads and the answer it
' writes. Only the members CLEREGSRE uses. Init is real (it builds the data layer); Esegui is a
' placeholder that throws NotImplementedException until it is written.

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

    Public Overridable Function Esegui(ByVal strDitta As String) As Boolean
        Throw New NotImplementedException("Esegui")
    End Function

End Class
