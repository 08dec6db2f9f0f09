''' <summary>
''' Base of every entity: the application object, the company, the data layer and the event
''' through which the entity talks to its host.
''' </summary>
Public Class CLE__BASN

    Public Event RemoteEvent As NTSEventHandler

    Public oApp As CLE__APP
    Public oScript As INT__SCRIPT
    Public oScriptE As INT__SCRIPT
    Public strDittaCorrente As String = ""
    ''' <summary>An object with custom versions of the entity's methods (CheckInvokeCustomFunction).</summary>
    Public CustomClass As Object = Nothing
    ''' <summary>The name of the data layer Init builds.</summary>
    Public strNomeDal As String = "BD__BASE"
    Public ocldBase As CLD__BASE

    ''' <summary>
    ''' Raises the event and returns once every listener has handled it, so the caller can read
    ''' the answer in e.RetValue.
    ''' </summary>
    Public Overridable Sub ThrowRemoteEvent(ByVal e As NTSEventArgs)
        RaiseEvent RemoteEvent(Me, e)
    End Sub

    ''' <summary>Keeps the application objects and builds the data layer named by strNomeDal.</summary>
    Protected Function InitBase(ByVal App As CLE__APP, ByVal oScriptEngine As INT__SCRIPT) As Boolean
        oApp = App
        oScript = oScriptEngine
        oScriptE = oScriptEngine
        If strDittaCorrente = "" Then strDittaCorrente = App.Ditta
        Dim oRet As Object = Nothing
        Dim strErr As String = ""
        If Not CLN__STD.NTSIstanziaDll(App.ServerDir, App.NetDir, strNomeDal, strNomeDal, oRet, strErr) Then
            Throw New NTSException(App.Tr(Me, 0, "ERRORE in fase di creazione Dal:" & vbCrLf & "|" & strErr & "|"))
        End If
        ocldBase = CType(oRet, CLD__BASE)
        Return ocldBase.Init(App)
    End Function

End Class
