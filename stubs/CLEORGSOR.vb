' Stand-in for the orders module of the surrounding program (not part of this project): only the
' members CLEREGSRE calls. It keeps one order in memory under the names the entity reads (header
' et_, lines ec_, number et_numdoc/ec_numdoc, date et_datdoc) and in the database as TESTORD (td_,
' number td_numord, date td_datord) and MOVORD (mo_, mo_numord), through ArchivioDocumenti
' (CLEVEBOLL.vb). Serial numbers, size lines, the transport sheet and the access rights stay in
' memory. Orders need the orders module of the licence (the bits bModOR reads), which the licence
' does not grant, so no order is opened or created. It prices nothing and asks nothing.

''' <summary>
''' Orders module: one order held as header (dttET), lines (dttEC) and their side tables, with
''' the flags the callers set before saving.
''' </summary>
Public Class CLEORGSOR
    Inherits CLE__BASN

    Public dttET As DataTable = New DataTable
    Public dttEC As DataTable = New DataTable
    ''' <summary>Serial-number movements of the lines.</summary>
    Public dttMOVMATR As DataTable = New DataTable
    ''' <summary>Size and colour lines.</summary>
    Public dttECTC As DataTable = New DataTable
    ''' <summary>Transport sheet of the order.</summary>
    Public dttSCHETRASP As DataTable = New DataTable
    ''' <summary>Access rights of the current user on orders (none kept: no restriction).</summary>
    Public dttAccconf As DataTable = New DataTable

    Public bModuloCRM As Boolean
    Public bIsCRMUser As Boolean
    ''' <summary>The order comes from the retail point of sale.</summary>
    Public bDocDaRetail As Boolean
    Public bNoCalcolaTotali As Boolean
    Public bDisabilitaCheckLotti As Boolean
    Public bDisabilitaCheckUbicaz As Boolean
    Public bDisabilitaCheckCommesse As Boolean
    Public bDisabilitaCheckFasi As Boolean
    Public bDisabilitaCheckMatricole As Boolean
    Public bDisabilitaCheckAnnoData As Boolean
    Public bDisabilitaDecodificaBarcode As Boolean
    ''' <summary>"N" turns off the credit and unpaid-bills check on insert.</summary>
    Public strContrFidoInsolinInsOrd As String = ""
    Public bHasChangesET As Boolean
    Public bInCreaDocDaGnor As Boolean
    Public bInDuplicadoc As Boolean
    Public bInApriDocSilent As Boolean
    Public bSaltaAfterInsert As Boolean
    Public bConsentiCreazOrdiniCliFornBloccoFisso As Boolean

    Protected oArchivio As ArchivioDocumenti

    Public Overridable Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbmenu As Object, _
                                     Optional ByVal strTabella As String = "", Optional ByVal bRemoting As Boolean = False, _
                                     Optional ByVal strRemoteServer As String = "", Optional ByVal strRemotePort As String = "") As Boolean
        Try
            If Not InitBase(App, oScriptEngine) Then Return False
            oArchivio = New ArchivioDocumenti(ocldBase, "TESTORD", "td_", "MOVORD", "mo_", "numord", "datord")
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>Initialisation that follows Init: the empty tables of an order.</summary>
    Public Overridable Function InitExt() As Boolean
        PreparaTabelle()
        Return True
    End Function

    Protected Overridable Sub PreparaTabelle()
        oArchivio.Struttura(dttET, dttEC)
        dttMOVMATR = New DataTable("MOVMATR")
        dttECTC = New DataTable("ECTC")
        dttSCHETRASP = New DataTable("SCHETRASP")
        dttAccconf = New DataTable("ACCCONF")
    End Sub

    ''' <summary>True when the licence grants the orders module; otherwise a message and False.</summary>
    Private Function ModuloOrdini(ByVal strDitta As String) As Boolean
        If ((2 And ModuliDittaDitt(strDitta)) <> 0) Or ((2048 And ModuliExtDittaDitt(strDitta)) <> 0) Then Return True
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Modulo ordini non abilitato")))
        Return False
    End Function

    ''' <summary>
    ''' Opens the order (or, with bNuovo, prepares an empty one) into dttET/dttEC and the side
    ''' tables, which dsOrd holds.
    ''' </summary>
    Public Overridable Function ApriOrdine(ByVal strDitta As String, ByVal bNuovo As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, _
                                           ByVal strSerie As String, ByVal lNumord As Integer, ByRef dsOrd As DataSet) As Boolean
        Try
            strDittaCorrente = strDitta
            PreparaTabelle()
            dsOrd = New DataSet
            dsOrd.Tables.AddRange({dttET, dttEC, dttMOVMATR, dttECTC, dttSCHETRASP, dttAccconf})
            If bNuovo Then Return True
            If Not ModuloOrdini(strDitta) Then Return False
            If Not oArchivio.Leggi(strDitta, strTipork, nAnno, strSerie, lNumord, dttET, dttEC) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Ordine |" & strTipork & " " & nAnno & "/" & strSerie & "/" & lNumord & "| inesistente")))
                Return False
            End If
            ChiaveRighe(strTipork, nAnno, strSerie, lNumord)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    Protected Sub ChiaveRighe(ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer)
        dttEC.Columns("codditt").DefaultValue = strDittaCorrente
        dttEC.Columns("ec_tipork").DefaultValue = strTipork
        dttEC.Columns("ec_anno").DefaultValue = nAnno
        dttEC.Columns("ec_serie").DefaultValue = strSerie
        dttEC.Columns("ec_numdoc").DefaultValue = lNumord
    End Sub

    ''' <summary>Starts a new order with the given key; False, with a message, when it already exists.</summary>
    Public Overridable Function NuovoOrdine(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, _
                                            ByVal strSerie As String, ByRef lNumord As Integer) As Boolean
        Try
            strDittaCorrente = strDitta
            If Not ModuloOrdini(strDitta) Then Return False
            If oArchivio.Esiste(strDitta, strTipork, nAnno, strSerie, lNumord) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Ordine |" & strTipork & " " & nAnno & "/" & strSerie & "/" & lNumord & "| già esistente")))
                Return False
            End If
            PreparaTabelle()
            dttET.Rows.Add(dttET.NewRow)
            With dttET.Rows(0)
                .Item("codditt") = strDitta
                .Item("et_tipork") = strTipork
                .Item("et_anno") = nAnno
                .Item("et_serie") = strSerie
                .Item("et_numdoc") = lNumord
                .Item("et_datdoc") = Today
            End With
            ChiaveRighe(strTipork, nAnno, strSerie, lNumord)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves the order: "N" new (refused when it exists; its number is recorded in the
    ''' numbering), "U" update (replaces what is stored), "D" deleted.
    ''' </summary>
    Public Overridable Function SalvaOrdine(ByVal strStato As String) As Boolean
        Try
            With dttET.Rows(0)
                Dim strTipork As String = NTSCStr(.Item("et_tipork"))
                Dim nAnno As Integer = NTSCInt(.Item("et_anno"))
                Dim strSerie As String = NTSCStr(.Item("et_serie"))
                Dim lNumord As Integer = NTSCInt(.Item("et_numdoc"))
                If strStato = "N" AndAlso oArchivio.Esiste(strDittaCorrente, strTipork, nAnno, strSerie, lNumord) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Ordine |" & strTipork & " " & nAnno & "/" & strSerie & "/" & lNumord & "| già esistente")))
                    Return False
                End If
                oArchivio.Cancella(strDittaCorrente, strTipork, nAnno, strSerie, lNumord)
                If strStato = "D" Then Return True
                oArchivio.Scrivi(dttET, dttEC)
                If strStato = "N" Then ocldBase.AggNuma(strDittaCorrente, strTipork, strSerie, nAnno, lNumord, False, False, "", Nothing)
            End With
            dttET.AcceptChanges()
            dttEC.AcceptChanges()
            bHasChangesET = False
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>Makes the order loaded last editable again (this module locks nothing, so there is nothing to release).</summary>
    Public Overridable Sub RipristinaDocumento()
    End Sub

    ''' <summary>Resets the working flags of the order before the caller sets its own.</summary>
    Public Overridable Sub ResetVar()
        bHasChangesET = False
        bInCreaDocDaGnor = False
        bInDuplicadoc = False
        bInApriDocSilent = False
        bSaltaAfterInsert = False
    End Sub

End Class
