''' <summary>
''' The application object: who is working, on which company and database file, in which
''' folders, with which number formats.
''' </summary>
Public Class CLE__APP

    Public Class Utente
        Public Nome As String = ""
    End Class

    Public Class VariabiliGlobali
        Public bGestAccconf As Boolean = False
    End Class

    ''' <summary>The database file the data layer opens (created from the schema when new).</summary>
    Public strDbFile As String = ""
    Public Ditta As String = ""
    Public User As New Utente
    Public oGvar As New VariabiliGlobali

    Public ServerDir As String = ""
    Public NetDir As String = ""
    Public AscDir As String = ""
    Public ChildImageDir As String = ""
    Public ErrorLogFile As String = ""
    Public InfoError As String = ""

    Public NDecImporti As Integer = 2
    Public NDecQta As Integer = 3
    Public NDecPrzUn As Integer = 5
    Public FormatImporti As String = "#,##0.00"
    Public FormatPrzUn As String = "#,##0.00###"
    Public FormatQta As String = "#,##0.###"
    Public FormatSconti As String = "0.00"

    Public bGPVDisconnesso As Boolean = False
    ''' <summary>The last code the barcode scanner read, for the entity to pick up.</summary>
    Public IS_BarcodeRead As String = ""

    Public Sub New(ByVal strDbFile As String, ByVal strDitta As String, ByVal strUtente As String)
        Me.strDbFile = strDbFile
        Ditta = strDitta
        User.Nome = strUtente
        ServerDir = AppDomain.CurrentDomain.BaseDirectory
        NetDir = ServerDir
        AscDir = Path.GetDirectoryName(Path.GetFullPath(strDbFile))
        ChildImageDir = AscDir
        ErrorLogFile = Path.Combine(AscDir, "errori.log")
        CLN__STD.strLogDir = AscDir
    End Sub

    ''' <summary>
    ''' Returns the text to show. The caller marks the values it inserted with "|"; the marks are
    ''' dropped. The number identifies the text for translation; there is only one language.
    ''' </summary>
    Public Function Tr(ByVal oCaller As Object, ByVal lId As Long, ByVal strTesto As String) As String
        Return strTesto.Replace("|", "")
    End Function

End Class
