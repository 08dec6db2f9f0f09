' Stand-in for the POS card terminal driver of the surrounding program (not part of this
' project; the device is not rebuilt): only the members CLEREGSRE calls. The terminal charges
' an amount of at least one cent and answers at once, during InviaPagamento, through
' RemoteEvent: "POS_OK" with "codpaga=<code>;importo=<amount>", where the code is the first
' payment of the payments table (TABPAGA) collected with that kind of card ("B" debit card,
' "V" credit card); "POS_ERROR" with the reason when it cannot charge.

''' <summary>
''' POS card terminal: sends a payment to the terminal of the workstation.
''' </summary>
Public Class CLE__GPOS
    Inherits CLE__BASN

    ''' <summary>Kind of card payment sent to the terminal.</summary>
    Public Enum TipoPagamentoPOS
        PagamentoACredito
        ACredito_Revolving
    End Enum

    Protected nTerminale As Integer = 0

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

    ''' <summary>Connects to terminal nCodCpos of the company; False for no terminal (0).</summary>
    Public Overridable Function InizializzaPOS(ByVal strDitta As String, ByVal nCodCpos As Integer) As Boolean
        strDittaCorrente = strDitta
        nTerminale = nCodCpos
        Return nTerminale <> 0
    End Function

    ''' <summary>Sends the payment; the terminal's answer comes through RemoteEvent before it returns.</summary>
    Public Overridable Function InviaPagamento(ByVal dImporto As Decimal, ByVal lTipoPagamento As TipoPagamentoPOS) As Boolean
        Try
            If nTerminale = 0 Then Return False
            If ArrDbl(dImporto, 2) <= 0 Then
                ThrowRemoteEvent(New NTSEventArgs("POS_ERROR", oApp.Tr(Me, 0, "Importo non valido: |" & dImporto.ToString(oApp.FormatImporti) & "|")))
                Return True
            End If
            Dim strTipincecr As String = If(lTipoPagamento = TipoPagamentoPOS.PagamentoACredito, "B", "V")
            Dim dtt As DataTable = ocldBase.OpenRecordset("SELECT tb_codpaga FROM TABPAGA WHERE codditt = @p0 AND tb_tipincecr = @p1 ORDER BY tb_codpaga", _
                                                          strDittaCorrente, strTipincecr)
            If dtt.Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("POS_ERROR", oApp.Tr(Me, 0, "Carta non accettata")))
            Else
                ThrowRemoteEvent(New NTSEventArgs("POS_OK", "codpaga=" & NTSCInt(dtt.Rows(0)(0)) & ";importo=" & CDblSQL(ArrDbl(dImporto, 2)) & ";"))
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

End Class
