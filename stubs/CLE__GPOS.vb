' Stand-in for the POS card terminal driver of the surrounding program (not part of this
' project; the device is not rebuilt): only the members CLEREGSRE calls. Init is real (it
' builds the data layer); the other methods are placeholders that throw NotImplementedException
' until they are written. The terminal answers through RemoteEvent ("POS_OK" / "POS_ERROR").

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

    ''' <summary>Connects to terminal nCodCpos of the company.</summary>
    Public Overridable Function InizializzaPOS(ByVal strDitta As String, ByVal nCodCpos As Integer) As Boolean
        Throw New NotImplementedException("InizializzaPOS")
    End Function

    ''' <summary>Sends the payment; the terminal's answer comes through RemoteEvent.</summary>
    Public Overridable Function InviaPagamento(ByVal dImporto As Decimal, ByVal lTipoPagamento As TipoPagamentoPOS) As Boolean
        Throw New NotImplementedException("InviaPagamento")
    End Function

End Class
