' Stand-in for the cash-movements module of the surrounding program (not part of this project):
' only the members CLEREGSRE calls (prepaid-card top-ups). Init builds the data layer; SalvaMov
' writes each movement into MOVCASSA with the next progressive number and, for the top-up of a
' card (xx_codtes), the card's credit movement into MOVGIFT; RemoteEvent is the base's event.

''' <summary>
''' Cash movements: records the movements of the till and the top-ups of prepaid cards.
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
    ''' back into its row; a row with a card in xx_codtes also adds mc_importo to the card's credit.
    ''' </summary>
    Public Overridable Function SalvaMov(ByRef dttMov As DataTable) As Boolean
        Try
            If Not dttMov.Columns.Contains("codditt") Then dttMov.Columns.Add("codditt", GetType(String))
            For Each dtr As DataRow In dttMov.Rows
                If dtr.RowState = DataRowState.Deleted Then Continue For
                dtr("codditt") = strDittaCorrente
                dtr("mc_progr") = NTSCInt(ocldBase.OpenRecordset("SELECT IFNULL(MAX(mc_progr), 0) + 1 FROM MOVCASSA WHERE codditt = @p0", strDittaCorrente).Rows(0)(0))
                Dim dttRiga As DataTable = dttMov.Clone
                dttRiga.ImportRow(dtr)
                ocldBase.ScriviRighe("MOVCASSA", dttRiga, "", "")
                If dttMov.Columns.Contains("xx_codtes") AndAlso NTSCInt(dtr("xx_codtes")) <> 0 Then
                    ocldBase.Execute("INSERT INTO MOVGIFT (codditt, mg_codtes, mg_dtmov, mg_valore, mg_valoreivato, mg_progrmc) VALUES (@p0, @p1, @p2, @p3, @p3, @p4)", _
                                     strDittaCorrente, NTSCInt(dtr("xx_codtes")), NTSCDate(dtr("mc_datmov")).Date, NTSCDec(dtr("mc_importo")), NTSCInt(dtr("mc_progr")))
                End If
            Next
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

End Class
