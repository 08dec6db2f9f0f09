''' <summary>
''' The shared business library of the sales programs: document totals, commercial conditions,
''' unit conversions, instalments, promotions and stock look-ups. The host creates it, calls Init
''' and hands it to the entity, which keeps it as oCleComm.
''' </summary>
Partial Public Class CLELBMENU
    Inherits CLE__BASN

    ''' <summary>Keeps the application objects and builds the data layer (ocldBase).</summary>
    Public Overridable Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, Optional ByVal strTabella As String = "", _
                                     Optional ByVal bRemoting As Boolean = False, Optional ByVal strRemoteServer As String = "", _
                                     Optional ByVal strRemotePort As String = "") As Boolean
        Try
            If Not InitBase(App, oScriptEngine) Then Return False
            Return True
        Catch ex As Exception
            Dim strInfoError As String = If(oApp Is Nothing, "", oApp.InfoError)
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", strInfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", strInfoError, "", False)))
            Return False
        End Try
    End Function

End Class
