''' <summary>
''' What an entity tells its host: TipoEvento says what kind of event it is ("" is a plain
''' message, "MSG_YESNO", "INPUTPWD", ...), Message carries the text, and the host writes its
''' answer into RetValue before ThrowRemoteEvent returns.
''' </summary>
Public Class NTSEventArgs
    Inherits EventArgs

    Public TipoEvento As String = ""
    Public Message As String = ""
    Public RetValue As String = ""

    Public Sub New(ByVal strTipoEvento As String, ByVal strMessage As String)
        TipoEvento = strTipoEvento
        Message = strMessage
    End Sub
End Class

Public Delegate Sub NTSEventHandler(ByVal sender As Object, ByRef e As NTSEventArgs)

Public Class NTSException
    Inherits Exception

    Public Sub New(ByVal strMessage As String)
        MyBase.New(strMessage)
    End Sub
End Class

''' <summary>
''' The key of a document: company, type, year, series and number.
''' </summary>
Public Class NTSDoc
    Public strDitta As String
    Public strTipork As String
    Public nAnno As Integer
    Public strSerie As String
    Public lNumdoc As Integer

    Public Sub New(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer)
        Me.strDitta = strDitta
        Me.strTipork = strTipork
        Me.nAnno = nAnno
        Me.strSerie = strSerie
        Me.lNumdoc = lNumdoc
    End Sub
End Class
