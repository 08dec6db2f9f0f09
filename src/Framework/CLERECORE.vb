''' <summary>
''' Base of the retail entities: the sale being edited (dsShared with TESTA and CORPO), the
''' customer and article buffers, and the checks every retail screen shares.
''' </summary>
Public Class CLERECORE
    Inherits CLE__BASN

    Public oCldCore As CLDRECORE
    ''' <summary>The shared business library the host hands to Init.</summary>
    Public oCleComm As CLELBMENU

    Public dsShared As DataSet
    Public dttEt As DataTable = New DataTable
    Public dttEc As DataTable = New DataTable
    Public dttClie As DataTable = New DataTable
    Public dttArti As DataTable = New DataTable
    Public dttBarcode As DataTable = New DataTable
    Public dttBcPesoVal As DataTable = New DataTable
    Public dttUdC As DataTable = New DataTable
    Public dttTabrepc As DataTable = New DataTable

    Public bNew As Boolean = True
    Public strTipo As String = "C"
    Public bHasChanges As Boolean
    Public strPrevCelValue As String = ""
    Public strOperatore As String = ""
    Public strSeparatoreUserPwd As String = ""

    Public bGestionePrezzi As Boolean
    Public bPrelistIvato As Boolean
    Public nClscan As Integer
    Public nClpran As Integer
    Public nTabling As Integer
    Public nPrperqta As Integer
    Public nScperqta As Integer

    Public Overridable Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbgsre As Object, _
                                     ByVal strTabella As String, ByVal bRemoting As Boolean, _
                                     ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
        oCleComm = CType(oCleLbgsre, CLELBMENU)
        If Not InitBase(App, oScriptEngine) Then Return False
        oCldCore = TryCast(ocldBase, CLDRECORE)
        Return True
    End Function

    ''' <summary>
    ''' Reads a personalisation ("Retail..."): True when it is set, with its value in column val
    ''' of row 0 (several rows when it holds a list).
    ''' </summary>
    Public Overridable Function LeggiPers(ByVal strNome As String, ByRef dtt As DataTable) As Boolean
        Return oCldCore.LeggiPers(strDittaCorrente, strNome, dtt)
    End Function

    ''' <summary>
    ''' Checks the code being set against its table (a four-letter name such as "PAGA" stands for
    ''' TABPAGA). A zero or blank code is accepted and clears the description. An unknown code is
    ''' reported and the column keeps its value.
    ''' </summary>
    Public Overridable Function ValCodice(ByVal e As DataColumnChangeEventArgs, ByVal strTabella As String, ByVal strCampoDescr As String, _
                                          ByVal strMsg As String, ByVal strTipo As String, Optional ByRef dtt As DataTable = Nothing) As Boolean
        Dim strDescr As String = ""
        Dim dttRis As DataTable = Nothing
        If strTabella.Length = 4 Then strTabella = "TAB" & strTabella
        If (strTipo = "N" AndAlso CLN__STD.NTSCInt(e.ProposedValue) = 0) OrElse (strTipo = "S" AndAlso CLN__STD.NTSCStr(e.ProposedValue).Trim = "") Then
            dttRis = New DataTable
        ElseIf Not ocldBase.ValCodiceDb(CLN__STD.NTSCStr(e.ProposedValue).Trim, strDittaCorrente, strTabella, strTipo, strDescr, dttRis) Then
            ThrowRemoteEvent(New NTSEventArgs("", strMsg))
            e.ProposedValue = e.Row(e.Column.ColumnName)
            Return False
        End If
        If e.Row.Table.Columns.Contains(strCampoDescr) AndAlso strCampoDescr <> e.Column.ColumnName Then e.Row(strCampoDescr) = strDescr
        dtt = dttRis
        Return True
    End Function

    ''' <summary>False, with the reason, when the value being set does not fit the column.</summary>
    Public Overridable Function CheckCellaShort(ByVal e As DataColumnChangeEventArgs, ByRef strMsg As String) As Boolean
        If e.ProposedValue Is Nothing OrElse IsDBNull(e.ProposedValue) Then Return True
        Try
            If e.Column.DataType Is GetType(String) Then
                If e.Column.MaxLength > 0 AndAlso e.ProposedValue.ToString.Length > e.Column.MaxLength Then
                    strMsg = "Valore '" & e.ProposedValue.ToString & "' troppo lungo per il campo " & e.Column.ColumnName
                    Return False
                End If
            Else
                Convert.ChangeType(e.ProposedValue, e.Column.DataType)
            End If
            Return True
        Catch ex As Exception
            strMsg = "Valore '" & e.ProposedValue.ToString & "' non valido per il campo " & e.Column.ColumnName
            Return False
        End Try
    End Function

    ''' <summary>Renames the columns that start with one prefix so that they start with another.</summary>
    Public Overridable Sub CambiaPrefissoCampiDatatable(ByVal dtt As DataTable, ByVal strTabellaDa As String, ByVal strTabellaA As String, _
                                                      ByVal strPrefissoDa As String, ByVal strPrefissoA As String)
        For Each dtc As DataColumn In dtt.Columns
            If dtc.ColumnName.StartsWith(strPrefissoDa, StringComparison.OrdinalIgnoreCase) Then
                dtc.ColumnName = strPrefissoA & dtc.ColumnName.Substring(strPrefissoDa.Length)
            End If
        Next
    End Sub

    ''' <summary>This machine's name, with its workstation row loaded into dttTabrepc.</summary>
    Public Overridable Function GetPcNameNoImpersonifica(ByVal bNoImpersonifica As Boolean) As String
        Dim strNome As String = CLN__STD.GetPcName(bNoImpersonifica)
        ocldBase.ValCodiceDb(strNome, strDittaCorrente, "TABREPC", "S", "", dttTabrepc)
        Return strNome
    End Function

    ''' <summary>
    ''' Reports a line beyond the retail limit strPers and lets an authorised operator allow it.
    ''' When operators may authorise strPers (RETAILAUT), the host is asked (INPUTPWD) for
    ''' operator and password joined by strSeparatoreUserPwd, or the password alone when no
    ''' separator is set; True when one whose own limit allows strValore answers (strOperatore
    ''' "=": the limit is the value, ">=": the limit is at least the value). A blank answer, or
    ''' three wrong ones, refuse.
    ''' </summary>
    Public Overridable Function MsgBoxErrRetail(ByVal strPers As String, ByVal strValore As String, ByVal strMsg As String, ByVal strOperatore As String) As Boolean
        Dim dttAut As DataTable = Nothing
        Try
            If Not oCldCore.GetAutorizzazioniRetail(strDittaCorrente, strPers, dttAut) Then
                ThrowRemoteEvent(New NTSEventArgs("", strMsg))
                Return False
            End If
            For nTentativo As Integer = 1 To 3
                Dim evPwd As New NTSEventArgs("INPUTPWD", strMsg & vbCrLf & oApp.Tr(Me, 0, "Per proseguire serve l'autorizzazione: indicare utente e password"))
                ThrowRemoteEvent(evPwd)
                Dim strRisposta As String = CLN__STD.NTSCStr(evPwd.RetValue)
                If strRisposta.Trim = "" Then Return False
                Dim strUtente As String = ""
                If strSeparatoreUserPwd <> "" AndAlso strRisposta.Contains(strSeparatoreUserPwd) Then
                    strUtente = strRisposta.Substring(0, strRisposta.IndexOf(strSeparatoreUserPwd))
                    strRisposta = strRisposta.Substring(strUtente.Length + strSeparatoreUserPwd.Length)
                End If
                For Each dtrAut As DataRow In dttAut.Rows
                    If CLN__STD.NTSCStr(dtrAut("ra_passwd")) = strRisposta AndAlso (strUtente = "" OrElse String.Equals(CLN__STD.NTSCStr(dtrAut("ra_opnome")), strUtente, StringComparison.OrdinalIgnoreCase)) Then
                        Dim dLimite As Decimal = CLN__STD.NTSCDec(dtrAut("ra_valore"))
                        Dim dValore As Decimal = CLN__STD.NTSCDec(strValore)
                        If (strOperatore = "=" AndAlso dLimite = dValore) OrElse (strOperatore = ">=" AndAlso dLimite >= dValore) Then Return True
                    End If
                Next
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Autorizzazione negata")))
            Next
            Return False
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    Private nBis As Integer = -1

    ''' <summary>
    ''' True when the host is the newer ("bis") point-of-sale screen (setting BSREGSRE/OPZIONI/
    ''' InterfacciaBis, read once): it shows the grid colours and hands the raw scan over in
    ''' oApp.IS_BarcodeRead.
    ''' </summary>
    Public Overridable Function IsBis() As Boolean
        If nBis = -1 Then nBis = If(Val(ocldBase.GetSettingBus("BSREGSRE", "OPZIONI", ".", "InterfacciaBis", "0", ".", "0")) <> 0, 1, 0)
        Return nBis = 1
    End Function

    ''' <summary>
    ''' The last opening of this workstation's till (a MOVCASSA movement with causale "A"): one
    ''' row with mc_datmov and mc_oramovi, both empty when the till was never opened.
    ''' </summary>
    Public Overridable Function DatiUltimaApertura(ByRef dtt As DataTable) As Boolean
        oCldCore.UltimaApertura(strDittaCorrente, CLN__STD.GetPcName(False), dtt)
        If dtt.Rows.Count = 0 Then dtt.Rows.Add()
        Return True
    End Function

    ''' <summary>
    ''' True when the retail may use the account: the personalisation RetailMastriAbilitati lists
    ''' the ledger masters allowed (all when it is not set).
    ''' </summary>
    Public Overridable Function PermessiMastroGPV(ByVal lConto As Integer) As Boolean
        Dim dttMastri As DataTable = Nothing
        If Not LeggiPers("RetailMastriAbilitati", dttMastri) Then Return True
        Dim dttConto As DataTable = Nothing
        If Not ocldBase.ValCodiceDb(lConto.ToString, strDittaCorrente, "ANAGRA", "N", "", dttConto) Then Return False
        Return dttMastri.Select("val = " & CLN__STD.CStrSQL(dttConto.Rows(0)("an_codmast"))).Length > 0
    End Function

    ''' <summary>
    ''' Opens a saved document as the sale: ds gets its header, lines, header extension (TESTAC)
    ''' and return practice, set up by the entity's ImpostaDataset "D", and the entity takes it as
    ''' an existing document (strTipo "D", bNew False). False when the document does not exist.
    ''' </summary>
    Public Overridable Function ApriDocumento(ByVal strTipoRk As String, ByVal lAnno As Integer, ByVal strSerie As String, ByVal lNum As Integer, ByRef ds As DataSet) As Boolean
        Return ApriSalvato("D", strTipoRk, lAnno, strSerie, lNum, ds)
    End Function

    ''' <summary>As ApriDocumento, for a saved order (ImpostaDataset "O", strTipo "O").</summary>
    Public Overridable Function ApriOrdine(ByVal strTipoRk As String, ByVal lAnno As Integer, ByVal strSerie As String, ByVal lNum As Integer, ByRef ds As DataSet) As Boolean
        Return ApriSalvato("O", strTipoRk, lAnno, strSerie, lNum, ds)
    End Function

    Private Function ApriSalvato(ByVal strTipoSale As String, ByVal strTipoRk As String, ByVal lAnno As Integer, ByVal strSerie As String, ByVal lNum As Integer, ByRef ds As DataSet) As Boolean
        ' CLEREGSRE hides strTipo and bNew with Shadows: they are set on the entity.
        Dim oPos As CLEREGSRE = CType(Me, CLEREGSRE)
        Try
            Dim bTrovato As Boolean
            If strTipoSale = "D" Then
                bTrovato = oPos.oCldGsre.ApriDocumento(strDittaCorrente, strTipoRk, lAnno, strSerie, lNum, ds)
            Else
                bTrovato = oPos.oCldGsre.ApriOrdine(strDittaCorrente, strTipoRk, lAnno, strSerie, lNum, ds)
            End If
            oPos.ApriPraticaDiReso(strTipoRk, lAnno, strSerie, lNum, ds)
            If Not oPos.ImpostaDataset(ds, strTipoSale) Then Return False
            If strTipoSale = "D" AndAlso dttEt.Rows.Count > 0 AndAlso oPos.dttEtc.Rows.Count > 0 Then
                ' The header fields a document keeps in TESTMAGC fill the columns ImpostaDataset adds
                ' for them, as loaded data: the column handlers are off meanwhile.
                RemoveHandler dttEt.ColumnChanging, AddressOf oPos.BeforeColUpdate_TESTA
                RemoveHandler dttEt.ColumnChanged, AddressOf oPos.AfterColUpdate_TESTA
                For Each strCampo As String In {"codrepc", "codstab", "datpromo", "orpromo", "codtes", "pagato2v", "pagato2cambio", "pagato2valu"}
                    dttEt.Rows(0)("et_" & strCampo) = oPos.dttEtc.Rows(0)("tm_" & strCampo)
                Next
                dttEt.AcceptChanges()
                AddHandler dttEt.ColumnChanging, AddressOf oPos.BeforeColUpdate_TESTA
                AddHandler dttEt.ColumnChanged, AddressOf oPos.AfterColUpdate_TESTA
            End If
            oPos.strTipo = strTipoSale
            oPos.bNew = False
            Return bTrovato
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The customer's card strTessera (RETESSERE) with its credit in xx_residuo, the sum of its
    ''' movements; an unknown card is reported and refused.
    ''' </summary>
    Public Overridable Function ValidaTessera(ByVal strTessera As String, ByRef dtt As DataTable) As Boolean
        If Not oCldCore.GetTessera(strDittaCorrente, CLN__STD.NTSCInt(strTessera), dtt) Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Tessera |" & strTessera & "| inesistente")))
            Return False
        End If
        Return True
    End Function

    ''' <summary>The points the loyalty card holds, over all its documents (0 without a card).</summary>
    Public Overridable Sub TotalePuntiCatalogoCorrente(ByVal lTessera As Integer, ByRef nPunti As Integer)
        nPunti = 0
        If lTessera = 0 Then Return
        nPunti = oCldCore.PuntiTessera(strDittaCorrente, lTessera)
    End Sub

    ''' <summary>
    ''' Hands the loyalty card to the host, which looks up the prizes it can redeem (event
    ''' "PREMIRIT", message the card code); nothing without a card.
    ''' </summary>
    Public Overridable Sub PremiRitirabili(ByVal lTessera As Integer)
        If lTessera <> 0 Then ThrowRemoteEvent(New NTSEventArgs("PREMIRIT", lTessera.ToString))
    End Sub

End Class
