' Stand-in for the export-profile module of the surrounding program (not part of this project):
' only the members CLEREGSRE calls (the cash-register "profile" mode). Init is real (it builds
' the data layer); Esegui is a placeholder that throws NotImplementedException until it is
' written.

''' <summary>
''' Export profiles: writes the records a query selects to files, as a profile describes.
''' </summary>
Public Class CLEIEIMEX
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
    ''' Runs profile lProfilo from table strTabellaIn to strTabellaOu into folder strDirFile, with
    ''' the where clauses strWhereIn and strWhereOu.
    ''' </summary>
    Public Overridable Function Esegui(ByVal lProfilo As Integer, ByVal strTabellaIn As String, ByVal strTabellaOu As String, _
                                       ByVal strDirFile As String, ByVal strWhereIn As String, ByVal nOpzione1 As Integer, _
                                       ByVal strOpzione1 As String, ByVal nOpzione2 As Integer, ByVal strOpzione2 As String, _
                                       ByVal strWhereOu As String) As Boolean
        Throw New NotImplementedException("Esegui")
    End Function

End Class
