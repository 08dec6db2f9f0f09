' Stand-in for the export-profile module of the surrounding program (not part of this project):
' only the members CLEREGSRE calls (the cash-register "profile" mode). It has no profile
' layouts: Esegui writes the rows that the condition selects from the input table to the file
' <output table>.TXT in the given folder, a header line of column names then one line per row,
' fields separated by ";". Errors go to the caller as IMEX_ERROR events.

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
    ''' the where clauses strWhereIn and strWhereOu. False, with an IMEX_ERROR event, when nothing
    ''' is selected or the file cannot be written.
    ''' </summary>
    Public Overridable Function Esegui(ByVal lProfilo As Integer, ByVal strTabellaIn As String, ByVal strTabellaOu As String, _
                                       ByVal strDirFile As String, ByVal strWhereIn As String, ByVal nOpzione1 As Integer, _
                                       ByVal strOpzione1 As String, ByVal nOpzione2 As Integer, ByVal strOpzione2 As String, _
                                       ByVal strWhereOu As String) As Boolean
        Try
            Dim dtt As DataTable = ocldBase.OpenRecordset("SELECT * FROM " & strTabellaIn & If(strWhereIn.Trim = "", "", " WHERE " & strWhereIn))
            If dtt.Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("IMEX_ERROR", oApp.Tr(Me, 0, "Profilo |" & lProfilo & "|: nessun record da esportare da |" & strTabellaIn & "|")))
                Return False
            End If
            Dim lstRighe As New List(Of String)
            lstRighe.Add(String.Join(";", dtt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
            For Each dtr As DataRow In dtt.Rows
                lstRighe.Add(String.Join(";", dtr.ItemArray.Select(Function(v) If(TypeOf v Is Decimal, CDblSQL(v), NTSCStr(v)))))
            Next
            File.WriteAllLines(Path.Combine(strDirFile, strTabellaOu & ".TXT"), lstRighe)
            Return True
        Catch ex As Exception
            ThrowRemoteEvent(New NTSEventArgs("IMEX_ERROR", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

End Class
