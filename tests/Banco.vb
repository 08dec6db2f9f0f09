<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh database with the example's rows, and the entity created and started the way the
''' example (the host) does it. Messages the entity raises are collected; questions get Risposta.
''' </summary>
Public Class Banco
    Public oApp As CLE__APP
    Public oMenu As CLELBMENU
    Public oPos As CLEREGSRE
    Public ds As New DataSet
    Public Messaggi As New List(Of NTSEventArgs)
    Public Risposta As String = "YES"

    Public Sub New(Optional ByVal strSqlExtra As String = "")
        ' As in the example: the point of sale works in Italian.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
        Dim strDb As String = Path.Combine(Path.GetTempPath(), "pos_" & Guid.NewGuid.ToString("N") & ".db")
        oApp = New CLE__APP(strDb, "DEMO", "test")
        oMenu = New CLELBMENU
        oMenu.Init(oApp, Nothing)
        Esegui(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "demo.sql")) & ";" & strSqlExtra)
        oPos = New CLEREGSRE
        AddHandler oPos.RemoteEvent, AddressOf Evento
    End Sub

    ''' <summary>Runs statements separated by ";" (@p0 is this machine's name).</summary>
    Public Sub Esegui(ByVal strSql As String)
        For Each strStmt As String In strSql.Split(";"c)
            If strStmt.Trim <> "" Then oMenu.ocldBase.Execute(strStmt, Environment.MachineName)
        Next
    End Sub

    Public Function Leggi(ByVal strSql As String) As DataTable
        Return oMenu.ocldBase.OpenRecordset(strSql)
    End Function

    ''' <summary>Init and the options, as the host's start does.</summary>
    Public Function Avvia() As CLEREGSRE
        oPos.Init(oApp, Nothing, oMenu, "", False, "", "")
        oPos.LeggiOpzioniRegistro()
        oPos.LeggePevePeac()
        oPos.VerificaPuntoCassaFittizio()
        Return oPos
    End Function

    ''' <summary>The start and a new ticket.</summary>
    Public Function Comanda() As CLEREGSRE
        Avvia()
        Assert.True(oPos.NuovaComanda("DEMO", ds), String.Join(" / ", Messaggi.Select(Function(m) m.Message)))
        Return oPos
    End Function

    ''' <summary>
    ''' Enters a line as the host screen does: a new row of dttEc, the article code, then the
    ''' quantity when one is given (0: the one proposed), and on confirm CorpoTestPreSalva and
    ''' RecordSalva. Returns the row (detached when the code was refused or merged into a line).
    ''' </summary>
    Public Function Riga(ByVal strCodart As String, Optional ByVal dQuant As Decimal = 0) As DataRow
        Dim dtr As DataRow = oPos.dttEc.NewRow
        oPos.dttEc.Rows.Add(dtr)
        dtr("ec_codart") = strCodart
        If dtr.RowState = DataRowState.Detached Then Return dtr
        If dQuant <> 0 Then dtr("ec_quant") = dQuant
        Dim nRow As Integer = oPos.dttEc.Rows.IndexOf(dtr)
        If oPos.CorpoTestPreSalva(oPos.dttEc, nRow) Then oPos.RecordSalva(nRow, False, Nothing)
        Return dtr
    End Function

    ''' <summary>True when a message containing strTesto was raised.</summary>
    Public Function Messaggio(ByVal strTesto As String) As Boolean
        Return Messaggi.Any(Function(m) m.Message.Contains(strTesto))
    End Function

    ''' <summary>The rows of a query as "a|b|..." joined by ";".</summary>
    Public Function Righe(ByVal strSql As String) As String
        Return String.Join(";", Leggi(strSql).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    ''' <summary>Generates the sale's document; a failure shows the messages raised.</summary>
    Public Sub Genera()
        Assert.True(oPos.GeneraDocumento(False), String.Join(" / ", Messaggi.Select(Function(m) m.Message)))
    End Sub

    Private Sub Evento(ByVal sender As Object, ByRef e As NTSEventArgs)
        Messaggi.Add(e)
        If e.TipoEvento.StartsWith("MSG_YESNO") Then e.RetValue = Risposta
    End Sub
End Class
