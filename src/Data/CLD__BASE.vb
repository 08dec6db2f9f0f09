Imports System.Globalization
Imports Mono.Data.Sqlite

''' <summary>
''' Base of the data layers: the connection to the database file named by the application
''' object (created from the shipped schema when it is empty), code lookups, settings,
''' personalisations, numbering and table structures.
''' </summary>
Public Class CLD__BASE

    Public oApp As CLE__APP
    Protected oConn As SqliteConnection

    ' One connection per database file, shared by every data layer of the process.
    Private Shared dicConn As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)

    Public Overridable Function Init(ByRef App As CLE__APP) As Boolean
        oApp = App
        Dim strFile As String = Path.GetFullPath(App.strDbFile)
        SyncLock dicConn
            If Not dicConn.TryGetValue(strFile, oConn) Then
                oConn = New SqliteConnection("Data Source=" & strFile & ";Version=3")
                oConn.Open()
                If CInt(OpenRecordset("SELECT COUNT(*) FROM sqlite_master WHERE type = 'table'").Rows(0)(0)) = 0 Then CreaSchema()
                dicConn(strFile) = oConn
            End If
        End SyncLock
        Return True
    End Function

    ''' <summary>Creates the tables of the shipped schema (Database/schema.sql).</summary>
    Protected Sub CreaSchema()
        Dim strSchema As String
        Using sr As New StreamReader(GetType(CLD__BASE).Assembly.GetManifestResourceStream("schema.sql"))
            strSchema = sr.ReadToEnd
        End Using
        Using tr As SqliteTransaction = oConn.BeginTransaction
            For Each strStmt As String In strSchema.Split(";"c)
                If strStmt.Trim <> "" Then Execute(strStmt)
            Next
            tr.Commit()
        End Using
    End Sub

    Private Function Comando(ByVal strSQL As String, ByVal arValori() As Object) As SqliteCommand
        Dim cmd As New SqliteCommand(strSQL, oConn)
        For i As Integer = 0 To arValori.Length - 1
            cmd.Parameters.Add(New SqliteParameter("@p" & i, If(arValori(i), DBNull.Value)))
        Next
        Return cmd
    End Function

    ''' <summary>Runs a query; the values take the places @p0, @p1, ... of the text.</summary>
    Public Function OpenRecordset(ByVal strSQL As String, ByVal ParamArray arValori() As Object) As DataTable
        Dim dtt As New DataTable
        Using cmd As SqliteCommand = Comando(strSQL, arValori)
            Using da As New SqliteDataAdapter(cmd)
                da.Fill(dtt)
            End Using
        End Using
        Return dtt
    End Function

    ''' <summary>Runs a statement; the values take the places @p0, @p1, ... of the text.</summary>
    Public Function Execute(ByVal strSQL As String, ByVal ParamArray arValori() As Object) As Integer
        Using cmd As SqliteCommand = Comando(strSQL, arValori)
            Return cmd.ExecuteNonQuery
        End Using
    End Function

    ''' <summary>
    ''' Writes the rows of a table under the column names the database table has (after the
    ''' prefix of the in-memory names is swapped for the database one); columns the database table
    ''' lacks are left out.
    ''' </summary>
    Public Sub ScriviRighe(ByVal strTabella As String, ByVal dtt As DataTable, ByVal strPrefDa As String, ByVal strPrefA As String)
        Dim colDb As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each dtr As DataRow In OpenRecordset("PRAGMA table_info(" & strTabella & ")").Rows
            colDb.Add(dtr("name").ToString)
        Next
        For Each dtr As DataRow In dtt.Rows
            If dtr.RowState = DataRowState.Deleted Then Continue For
            Dim colonne As New List(Of String)
            Dim valori As New List(Of Object)
            For Each dtc As DataColumn In dtt.Columns
                Dim strNome As String = dtc.ColumnName
                If strPrefDa <> "" AndAlso strNome.StartsWith(strPrefDa, StringComparison.OrdinalIgnoreCase) Then strNome = strPrefA & strNome.Substring(strPrefDa.Length)
                If colDb.Contains(strNome) Then
                    colonne.Add(strNome)
                    valori.Add(dtr(dtc))
                End If
            Next
            Dim segnaposti As New List(Of String)
            For i As Integer = 0 To colonne.Count - 1
                segnaposti.Add("@p" & i)
            Next
            Execute("INSERT INTO " & strTabella & " (" & String.Join(", ", colonne) & ") VALUES (" & String.Join(", ", segnaposti) & ")", valori.ToArray)
        Next
    End Sub

    ''' <summary>
    ''' How a table is looked up by code: its database table, key column, description column, the
    ''' columns the three filters apply to and a fixed condition. A four-letter name such as "PAGA"
    ''' stands for TABPAGA, whose key is tb_codpaga and description tb_despaga.
    ''' </summary>
    Protected Overridable Function DefTabella(ByVal strTabella As String) As String()
        Select Case strTabella.ToUpper
            Case "ANAGRA", "ANAGCA" : Return {"ANAGRA", "an_conto", "an_descr1", "", "", "", ""}
            Case "ANAGRAC" : Return {"ANAGRA", "an_conto", "an_descr1", "", "", "", "an_tipo = 'C'"}
            Case "ANAGRACF" : Return {"ANAGRA", "an_conto", "an_descr1", "", "", "", "an_tipo IN ('C', 'F')"}
            Case "DESTDIV" : Return {"DESTDIV", "dd_coddest", "dd_nomdest", "dd_conto", "", "", ""}
            Case "ABI" : Return {"ABI", "ab_abi", "ab_descr", "", "", "", ""}
            Case "CAB" : Return {"CAB", "cb_cab", "cb_descr", "cb_abi", "", "", ""}
            Case "COMMESS" : Return {"COMMESS", "co_comme", "co_descr1", "", "", "", ""}
            Case "SUBCOMM" : Return {"SUBCOMM", "sco_subcommeca", "sco_descr", "sco_commeca", "", "", ""}
            Case "ARTICO" : Return {"ARTICO", "ar_codart", "ar_descr", "", "", "", ""}
            Case "ARTICOGIFT" : Return {"ARTICOGIFT", "ag_codart", "", "", "", "", ""}
            Case "ARTFASI" : Return {"ARTFASI", "af_fase", "af_descr", "af_codart", "", "", ""}
            Case "ARTMAGA" : Return {"ARTMAGA", "am_magaz", "", "am_codart", "am_fase", "", ""}
            Case "ANALOTTI" : Return {"ANALOTTI", "alo_lotto", "alo_descr", "alo_codart", "", "", ""}
            Case "ANALOTTIX" : Return {"ANALOTTIX", "alo_lottox", "alo_descr", "alo_codart", "", "", ""}
            Case "BARCODE" : Return {"BARCODE", "bc_code", "", "", "", "", ""}
            Case "TARIC" : Return {"TARIC", "ta_codnomc", "ta_descr", "", "", "", ""}
            Case "TABVALU" : Return {"TABVALU", "tb_codvalu", "tb_nomvalu", "", "", "", ""}
        End Select
        If strTabella.Length = 4 Then strTabella = "TAB" & strTabella
        Dim strSuff As String = strTabella.Substring(3).ToLower
        Return {strTabella.ToUpper, "tb_cod" & strSuff, "tb_des" & strSuff, "", "", "", ""}
    End Function

    ''' <summary>
    ''' Looks a code up in a table (strTipo "N" numeric, "S" text code): True when found, with
    ''' its description and its row in a fresh table.
    ''' </summary>
    Public Overridable Function ValCodiceDb(ByVal strCodice As String, ByVal strDitta As String, ByVal strTabella As String, ByVal strTipo As String, _
                                            Optional ByRef strDescr As String = "", Optional ByRef dtt As DataTable = Nothing, _
                                            Optional ByVal strFiltro1 As String = "", Optional ByVal strFiltro2 As String = "", _
                                            Optional ByVal strFiltro3 As String = "") As Boolean
        Dim def() As String = DefTabella(strTabella)
        Dim valori As New List(Of Object)
        valori.Add(strDitta)
        valori.Add(If(strTipo = "N", CObj(CLN__STD.NTSCInt(strCodice)), CObj(strCodice)))
        Dim strSQL As String = "SELECT * FROM " & def(0) & " WHERE codditt = @p0 AND " & def(1) & " = @p1"
        Dim filtri() As String = {strFiltro1, strFiltro2, strFiltro3}
        For i As Integer = 0 To 2
            If def(3 + i) <> "" AndAlso filtri(i) <> "" Then
                strSQL &= " AND " & def(3 + i) & " = @p" & valori.Count
                valori.Add(filtri(i))
            End If
        Next
        If def(6) <> "" Then strSQL &= " AND " & def(6)
        dtt = OpenRecordset(strSQL, valori.ToArray)
        If dtt.Rows.Count = 0 Then
            strDescr = ""
            Return False
        End If
        strDescr = If(def(2) <> "" AndAlso dtt.Columns.Contains(def(2)), CLN__STD.NTSCStr(dtt.Rows(0)(def(2))), "")
        Return True
    End Function

    ''' <summary>A setting of the program (its default when not set).</summary>
    Public Overridable Function GetSettingBus(ByVal strProg As String, ByVal strSezione As String, ByVal strSottosez As String, ByVal strChiave As String, _
                                              ByVal strDefault As String, ByVal strTipo As String, ByVal strDefault2 As String) As String
        Return GetSettingBusDitt("", strProg, strSezione, strSottosez, strChiave, strDefault, strTipo, strDefault2)
    End Function

    ''' <summary>A setting of the program for a company, else the general one, else its default.</summary>
    Public Overridable Function GetSettingBusDitt(ByVal strDitta As String, ByVal strProg As String, ByVal strSezione As String, ByVal strSottosez As String, _
                                                  ByVal strChiave As String, ByVal strDefault As String, ByVal strTipo As String, ByVal strDefault2 As String) As String
        Dim dtt As DataTable = OpenRecordset("SELECT st_valore FROM SETTINGS WHERE codditt IN (@p0, '') AND st_prog = @p1 COLLATE NOCASE" & _
                                             " AND st_sezione = @p2 COLLATE NOCASE AND st_sottosez = @p3 COLLATE NOCASE AND st_chiave = @p4 COLLATE NOCASE" & _
                                             " ORDER BY codditt DESC", strDitta, strProg, strSezione, strSottosez, strChiave)
        If dtt.Rows.Count = 0 Then Return strDefault
        Return CLN__STD.NTSCStr(dtt.Rows(0)(0))
    End Function

    Public Overridable Function SaveSettingBus(ByVal strProg As String, ByVal strSezione As String, ByVal strSottosez As String, ByVal strChiave As String, _
                                               ByVal strValore As String, ByVal strTipo As String, ByVal strOpz1 As String, ByVal strOpz2 As String, ByVal strOpz3 As String) As Boolean
        Execute("DELETE FROM SETTINGS WHERE codditt = '' AND st_prog = @p0 COLLATE NOCASE AND st_sezione = @p1 COLLATE NOCASE" & _
                " AND st_sottosez = @p2 COLLATE NOCASE AND st_chiave = @p3 COLLATE NOCASE", strProg, strSezione, strSottosez, strChiave)
        Execute("INSERT INTO SETTINGS (codditt, st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES ('', @p0, @p1, @p2, @p3, @p4)", _
                strProg, strSezione, strSottosez, strChiave, strValore)
        Return True
    End Function

    ''' <summary>The empty structure of a database table, with typed columns.</summary>
    Public Overridable Function GetTableStructure(ByVal strTabella As String, ByVal bConChiavi As Boolean, ByRef dtt As DataTable, Optional ByVal oOpzioni As Object = Nothing) As Boolean
        dtt = OpenRecordset("SELECT * FROM " & strTabella & " WHERE 0 = 1")
        dtt.TableName = strTabella
        Return True
    End Function

    ''' <summary>Gives the columns of a table of the DataSet the defaults of the database table.</summary>
    Public Overridable Sub SetTableDefaultValueFromDB(ByVal strTabellaDb As String, ByVal strTabellaDs As String, ByRef ds As DataSet)
        Dim dttDs As DataTable = ds.Tables(strTabellaDs)
        For Each dtr As DataRow In OpenRecordset("PRAGMA table_info(" & strTabellaDb & ")").Rows
            Dim strCol As String = dtr("name").ToString
            If IsDBNull(dtr("dflt_value")) OrElse Not dttDs.Columns.Contains(strCol) Then Continue For
            Dim strDefault As String = dtr("dflt_value").ToString.Trim("'"c)
            Dim dtc As DataColumn = dttDs.Columns(strCol)
            If dtc.DataType Is GetType(String) Then
                dtc.DefaultValue = strDefault
            ElseIf dtc.DataType Is GetType(Date) Then
                dtc.DefaultValue = Date.Parse(strDefault, CultureInfo.InvariantCulture)
            Else
                dtc.DefaultValue = Convert.ChangeType(Decimal.Parse(strDefault, CultureInfo.InvariantCulture), dtc.DataType)
            End If
        Next
    End Sub

    Public Overridable Sub SetTableDefaultValueFromDB(ByVal strTabella As String, ByRef ds As DataSet)
        SetTableDefaultValueFromDB(strTabella, strTabella, ds)
    End Sub

    ''' <summary>The next free number of a numbering (type, series, year).</summary>
    Public Overridable Function LegNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer, ByVal bBlocca As Boolean) As Integer
        Dim dtt As DataTable = OpenRecordset("SELECT nu_numero FROM NUMERAZ WHERE codditt = @p0 AND nu_tipo = @p1 AND nu_serie = @p2 AND nu_anno = @p3", _
                                             strDitta, strTipo, strSerie, nAnno)
        If dtt.Rows.Count = 0 Then Return 1
        Return CLN__STD.NTSCInt(dtt.Rows(0)(0)) + 1
    End Function

    ''' <summary>
    ''' Records a number as used, so that the numbering goes on after it; a lower number leaves
    ''' the numbering as it is. Returns the number.
    ''' </summary>
    Public Overridable Function AggNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer, ByVal lNum As Integer, _
                                       ByVal bBlocca As Boolean, ByVal bControlla As Boolean, ByRef strErr As String, ByVal oOpzioni As Object) As Integer
        If Execute("UPDATE NUMERAZ SET nu_numero = @p4 WHERE codditt = @p0 AND nu_tipo = @p1 AND nu_serie = @p2 AND nu_anno = @p3 AND nu_numero < @p4", _
                   strDitta, strTipo, strSerie, nAnno, lNum) = 0 Then
            Execute("INSERT INTO NUMERAZ (codditt, nu_tipo, nu_serie, nu_anno, nu_numero) SELECT @p0, @p1, @p2, @p3, @p4" & _
                    " WHERE NOT EXISTS (SELECT 1 FROM NUMERAZ WHERE codditt = @p0 AND nu_tipo = @p1 AND nu_serie = @p2 AND nu_anno = @p3)", _
                    strDitta, strTipo, strSerie, nAnno, lNum)
        End If
        Return lNum
    End Function

    ''' <summary>Refuses a database older than the version the caller needs.</summary>
    Public Overridable Sub SetDbVersionNeeded(ByVal nVersione As Integer, ByVal nRelease As Integer)
        Dim dtt As DataTable = OpenRecordset("SELECT dv_versione, dv_release FROM DBVERSION")
        If dtt.Rows.Count = 0 Then Return
        Dim nDbVers As Integer = CLN__STD.NTSCInt(dtt.Rows(0)(0))
        Dim nDbRel As Integer = CLN__STD.NTSCInt(dtt.Rows(0)(1))
        If nDbVers < nVersione OrElse (nDbVers = nVersione AndAlso nDbRel < nRelease) Then
            Throw New NTSException(oApp.Tr(Me, 0, "Il database è alla versione |" & nDbVers & "." & nDbRel & "|: serve almeno la |" & nVersione & "." & nRelease & "|"))
        End If
    End Sub

End Class
