' Stand-in for the cash-movements module of the surrounding program (not part of this project):
' only the members CLEREGSRE calls (prepaid-card top-ups). Init is real (it builds the data
' layer); SalvaMov is a placeholder that throws NotImplementedException until it is written.

''' <summary>
''' Cash movements: records the movements of prepaid and gift cards.
''' </summary>
Public Class CLEREMOCA
    Inherits CLE__BASN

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
    ''' Saves the movements in dttMov (mc_ columns) and writes the number given to each (mc_progr)
    ''' back into its row.
    ''' </summary>
    Public Overridable Function SalvaMov(ByRef dttMov As DataTable) As Boolean
        Throw New NotImplementedException("SalvaMov")
    End Function

End Class
