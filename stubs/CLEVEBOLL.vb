' Stand-in for the sales-document module of the surrounding program (not part of this project):
' CLEMGDOCU, the warehouse-document entity base, and CLEVEBOLL, the sales-document module built
' on it. Only the members CLEREGSRE calls are declared. It keeps one document in memory under the
' names the entity reads (header et_, lines ec_, number et_numdoc/ec_numdoc, date et_datdoc,
' header extension tm_, serial numbers mma_) and in the database under its own prefixes: TESTMAG
' (tm_), MOVMAG (mm_), TESTMAGC (tm_) and MOVMATR (mma_). Size lines, the transport sheet and the
' access rights stay in memory. It prices nothing and asks nothing: line values come from the
' prices the lines carry and totals from the shared library's CalcolaDoc; saving a new document
' records its number in the numbering; saving moves the stock (ARTPRO.ap_esist) of its lines by the
' sign of their causale, and deleting or rewriting it takes the old lines' movement back. The
' figurative invoice moves none: its goods left with the receipt. ArchivioDocumenti (below) also
' serves the orders stand-in.

''' <summary>
''' Warehouse-document entity base: one document held as header (dttET), lines (dttEC) and their
''' side tables, with the flags the callers set before saving.
''' </summary>
Public Class CLEMGDOCU
    Inherits CLE__BASN

    Public dttET As DataTable = New DataTable
    Public dttEC As DataTable = New DataTable
    ''' <summary>Header extension (tm_ columns: workstation, store, promotions, contributions).</summary>
    Public dttETC As DataTable = New DataTable
    ''' <summary>Serial-number movements of the lines.</summary>
    Public dttMOVMATR As DataTable = New DataTable
    ''' <summary>Size and colour lines.</summary>
    Public dttECTC As DataTable = New DataTable
    ''' <summary>Transport sheet of the document.</summary>
    Public dttSCHETRASP As DataTable = New DataTable
    ''' <summary>Access rights of the current user on documents (none kept: no restriction).</summary>
    Public dttAccconf As DataTable = New DataTable

    Public bModuloCRM As Boolean
    Public bIsCRMUser As Boolean
    ''' <summary>The document comes from the retail point of sale.</summary>
    Public bDocDaRetail As Boolean
    ''' <summary>CalcolaTotali leaves the totals as the caller set them.</summary>
    Public bNoCalcolaTotali As Boolean
    Public bDisabilitaCheckLotti As Boolean
    Public bDisabilitaCheckUbicaz As Boolean
    Public bDisabilitaCheckCommesse As Boolean
    Public bDisabilitaCheckFasi As Boolean
    Public bDisabilitaCheckMatricole As Boolean
    Public bDisabilitaCheckAnnoData As Boolean
    Public bDisabilitaDecodificaBarcode As Boolean
    ''' <summary>Expense items (PNFA) are handled on save.</summary>
    Public bCallPnfa As Boolean
    Public strCallPnfa As String = ""
    ''' <summary>"N" turns off the credit and unpaid-bills check on insert.</summary>
    Public strContrFidoInsolinInsDoc As String = ""
    Public bModifCastScad As Boolean
    Public bHasChangesET As Boolean
    Public bInCreaDocDaGnor As Boolean
    Public bInDuplicadoc As Boolean
    Public bInApriDocSilent As Boolean
    Public bSaltaAfterInsert As Boolean
    ''' <summary>The deposits are taken as already verified.</summary>
    Public bAccontiVerificati As Boolean
    Public bConsentiCreazDocumCliFornBloccoFisso As Boolean

    ''' <summary>The shared business library handed to Init (document totals).</summary>
    Protected oCleComm As CLELBMENU
    Protected oArchivio As ArchivioDocumenti

    Public Overridable Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbmenu As Object, _
                                     Optional ByVal strTabella As String = "", Optional ByVal bRemoting As Boolean = False, _
                                     Optional ByVal strRemoteServer As String = "", Optional ByVal strRemotePort As String = "") As Boolean
        Try
            If Not InitBase(App, oScriptEngine) Then Return False
            oCleComm = CType(oCleLbmenu, CLELBMENU)
            oArchivio = New ArchivioDocumenti(ocldBase, "TESTMAG", "tm_", "MOVMAG", "mm_", "numdoc", "datdoc")
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>Initialisation that follows Init: the empty tables of a document.</summary>
    Public Overridable Function InitExt() As Boolean
        Try
            PreparaTabelle(New DataSet)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>Empty tables for a document, held by ds.</summary>
    Protected Overridable Sub PreparaTabelle(ByVal ds As DataSet)
        oArchivio.Struttura(dttET, dttEC)
        ocldBase.GetTableStructure("TESTMAGC", False, dttETC)
        ocldBase.GetTableStructure("MOVMATR", False, dttMOVMATR)
        dttECTC = New DataTable("ECTC")
        For Each strCol As String In {"ec_tipork", "ec_serie"}
            dttECTC.Columns.Add(strCol, GetType(String))
        Next
        For Each strCol As String In {"ec_anno", "ec_numdoc", "ec_riga"}
            dttECTC.Columns.Add(strCol, GetType(Integer))
        Next
        For i As Integer = 1 To 24
            dttECTC.Columns.Add("ec_quant" & i.ToString("00"), GetType(Decimal)).DefaultValue = 0D
        Next
        dttSCHETRASP = New DataTable("SCHETRASP")
        dttAccconf = New DataTable("ACCCONF")
        ds.Tables.AddRange({dttET, dttEC, dttETC, dttMOVMATR, dttECTC, dttSCHETRASP, dttAccconf})
        ocldBase.SetTableDefaultValueFromDB("TESTMAGC", ds)
        ocldBase.SetTableDefaultValueFromDB("MOVMATR", ds)
        dttMOVMATR.Columns("codditt").DefaultValue = strDittaCorrente
    End Sub

    ''' <summary>Gives the lines and serial numbers added from now on the key of the document.</summary>
    Protected Sub ChiaveRighe(ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer)
        dttEC.Columns("codditt").DefaultValue = strDittaCorrente
        dttEC.Columns("ec_tipork").DefaultValue = strTipork
        dttEC.Columns("ec_anno").DefaultValue = nAnno
        dttEC.Columns("ec_serie").DefaultValue = strSerie
        dttEC.Columns("ec_numdoc").DefaultValue = lNumdoc
    End Sub

    ''' <summary>
    ''' Opens the document (or, with bNuovo, prepares an empty one) into dttET/dttEC and the side
    ''' tables, which dsDoc holds. False, with a message, when the document does not exist.
    ''' </summary>
    Public Overridable Function ApriDoc(ByVal strDitta As String, ByVal bNuovo As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, _
                                        ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dsDoc As DataSet) As Boolean
        Try
            strDittaCorrente = strDitta
            dsDoc = New DataSet
            PreparaTabelle(dsDoc)
            If bNuovo Then Return True
            If Not oArchivio.Leggi(strDitta, strTipork, nAnno, strSerie, lNumdoc, dttET, dttEC) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Documento |" & strTipork & " " & nAnno & "/" & strSerie & "/" & lNumdoc & "| inesistente")))
                Return False
            End If
            Dim arChiave() As Object = {strDitta, strTipork, nAnno, strSerie, lNumdoc}
            dttETC.Merge(ocldBase.OpenRecordset("SELECT * FROM TESTMAGC WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4", arChiave))
            If dttETC.Rows.Count = 0 Then dttETC.Rows.Add(strDitta, strTipork, nAnno, strSerie, lNumdoc)
            dttMOVMATR.Merge(ocldBase.OpenRecordset("SELECT * FROM MOVMATR WHERE codditt = @p0 AND mma_tipork = @p1 AND mma_anno = @p2 AND mma_serie = @p3 AND mma_numdoc = @p4", arChiave))
            ChiaveRighe(strTipork, nAnno, strSerie, lNumdoc)
            For Each dtt As DataTable In dsDoc.Tables
                dtt.AcceptChanges()
            Next
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts a new document with the given key (header dated today and its extension row).
    ''' False, with a message, when a document with that key already exists.
    ''' </summary>
    Public Overridable Function NuovoDocumento(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, _
                                               ByVal strSerie As String, ByRef lNumdoc As Integer) As Boolean
        Try
            strDittaCorrente = strDitta
            If oArchivio.Esiste(strDitta, strTipork, nAnno, strSerie, lNumdoc) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Documento |" & strTipork & " " & nAnno & "/" & strSerie & "/" & lNumdoc & "| già esistente")))
                Return False
            End If
            PreparaTabelle(New DataSet)
            Dim dtr As DataRow = dttET.NewRow
            dtr("codditt") = strDitta
            dtr("et_tipork") = strTipork
            dtr("et_anno") = nAnno
            dtr("et_serie") = strSerie
            dtr("et_numdoc") = lNumdoc
            dtr("et_datdoc") = Today
            dttET.Rows.Add(dtr)
            dttETC.Rows.Add(strDitta, strTipork, nAnno, strSerie, lNumdoc)
            ChiaveRighe(strTipork, nAnno, strSerie, lNumdoc)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves the document: "N" new (refused when it exists; its number is recorded in the
    ''' numbering), "U" update (replaces what is stored), "D" deleted.
    ''' </summary>
    Public Overridable Function SalvaDocumento(ByVal strStato As String) As Boolean
        Try
            With dttET.Rows(0)
                Dim strTipork As String = NTSCStr(.Item("et_tipork"))
                Dim nAnno As Integer = NTSCInt(.Item("et_anno"))
                Dim strSerie As String = NTSCStr(.Item("et_serie"))
                Dim lNumdoc As Integer = NTSCInt(.Item("et_numdoc"))
                Dim arChiave() As Object = {strDittaCorrente, strTipork, nAnno, strSerie, lNumdoc}
                If strStato = "N" AndAlso oArchivio.Esiste(strDittaCorrente, strTipork, nAnno, strSerie, lNumdoc) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Documento |" & strTipork & " " & nAnno & "/" & strSerie & "/" & lNumdoc & "| già esistente")))
                    Return False
                End If
                ' The stock moved by the lines stored (when the document is deleted or rewritten) is taken back.
                Dim dttTestaPrec As New DataTable, dttRighePrec As New DataTable
                oArchivio.Leggi(strDittaCorrente, strTipork, nAnno, strSerie, lNumdoc, dttTestaPrec, dttRighePrec)
                MuoviEsistenza(dttRighePrec, -1)
                oArchivio.Cancella(strDittaCorrente, strTipork, nAnno, strSerie, lNumdoc)
                ocldBase.Execute("DELETE FROM TESTMAGC WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4", arChiave)
                ocldBase.Execute("DELETE FROM MOVMATR WHERE codditt = @p0 AND mma_tipork = @p1 AND mma_anno = @p2 AND mma_serie = @p3 AND mma_numdoc = @p4", arChiave)
                If strStato = "D" Then Return True

                CalcolaTotali()
                oArchivio.Scrivi(dttET, dttEC)
                MuoviEsistenza(dttEC, 1)
                ocldBase.ScriviRighe("TESTMAGC", dttETC, "", "")
                ocldBase.ScriviRighe("MOVMATR", dttMOVMATR, "", "")
                If strStato = "N" Then ocldBase.AggNuma(strDittaCorrente, TipoNumerazione(strTipork), strSerie, nAnno, lNumdoc, False, False, "", Nothing)
            End With
            dttET.AcceptChanges()
            dttEC.AcceptChanges()
            dttETC.AcceptChanges()
            dttMOVMATR.AcceptChanges()
            bHasChangesET = False
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the stock (ap_esist) of each line's article in its warehouse, phase, job order and size
    ''' by its quantity times the sign of its causale (TABCAUM.tb_esist), times nVerso (-1 takes it back).
    ''' The special codes D and M are no goods.
    ''' </summary>
    Protected Sub MuoviEsistenza(ByVal dttRighe As DataTable, ByVal nVerso As Integer)
        For Each dtrRiga As DataRow In dttRighe.Rows
            If dtrRiga.RowState = DataRowState.Deleted OrElse NTSCStr(dtrRiga("ec_codart")) = "D" OrElse NTSCStr(dtrRiga("ec_codart")) = "M" Then Continue For
            Dim dttCausale As DataTable = ocldBase.OpenRecordset("SELECT tb_esist FROM TABCAUM WHERE codditt = @p0 AND tb_codcaum = @p1", strDittaCorrente, NTSCInt(dtrRiga("ec_causale")))
            If dttCausale.Rows.Count = 0 OrElse NTSCInt(dttCausale.Rows(0)("tb_esist")) = 0 Then Continue For
            Dim arValori() As Object = {strDittaCorrente, NTSCStr(dtrRiga("ec_codart")), NTSCInt(dtrRiga("ec_magaz")), NTSCInt(dtrRiga("ec_fase")), _
                                        NTSCInt(dtrRiga("ec_commeca")), NTSCStr(dtrRiga("ec_tctaglia")), _
                                        nVerso * NTSCInt(dttCausale.Rows(0)("tb_esist")) * NTSCDec(dtrRiga("ec_quant"))}
            If ocldBase.Execute("UPDATE ARTPRO SET ap_esist = ap_esist + @p6 WHERE codditt = @p0 AND ap_codart = @p1 AND ap_magaz = @p2 AND ap_fase = @p3" & _
                                " AND ap_commeca = @p4 AND ap_tctaglia = @p5", arValori) = 0 Then
                ocldBase.Execute("INSERT INTO ARTPRO (codditt, ap_codart, ap_magaz, ap_fase, ap_commeca, ap_tctaglia, ap_esist) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", arValori)
            End If
        Next
    End Sub

    ''' <summary>The numbering a document type takes its numbers from (credit notes share the invoices' one, ...).</summary>
    Protected Overridable Function TipoNumerazione(ByVal strTipork As String) As String
        Select Case strTipork
            Case "A", "D", "E", "N", "£" : Return "A"
            Case "L", "K", "J", "(" : Return "L"
            Case "F", "I" : Return "F"
            Case "V" : Return "VV"
        End Select
        Return strTipork
    End Function

    ''' <summary>Makes the document loaded last editable again (this module locks nothing, so there is nothing to release).</summary>
    Public Overridable Sub RipristinaDocumento()
    End Sub

    ''' <summary>Resets the working flags of the document before the caller sets its own.</summary>
    Public Overridable Sub ResetVar()
        bHasChangesET = False
        bInCreaDocDaGnor = False
        bInDuplicadoc = False
        bInApriDocSilent = False
        bSaltaAfterInsert = False
        bAccontiVerificati = False
    End Sub

    ''' <summary>
    ''' The document totals (merchandise, VAT by code, total, contributions) from the line values,
    ''' through the shared library; nothing when bNoCalcolaTotali is set.
    ''' </summary>
    Public Overridable Sub CalcolaTotali()
        Try
            If bNoCalcolaTotali Then Return
            Dim oPar As New CLELBMENU.Parametri
            oPar.strNomProg = "BSVEBOLL"
            oPar.bCalcolaColli = True
            Dim oTestata As CLELBMENU.OutTestata = Nothing
            Dim oCorpo() As CLELBMENU.OutCorpo = Nothing
            Dim strErr As String = ""
            If Not oCleComm.CalcolaDoc(strDittaCorrente, oPar, dttET.Rows(0), dttETC, dttEC, oTestata, oCorpo, strErr) Then
                ThrowRemoteEvent(New NTSEventArgs("", strErr))
                Return
            End If
            With dttET.Rows(0)
                .Item("et_totmerce") = oTestata.dTotMerce
                .Item("et_totlordo") = oTestata.dTotlordo
                .Item("et_totomag") = oTestata.dTotomag
                .Item("et_totcoll") = oTestata.dTotcoll
                .Item("et_impprov") = oTestata.dImpprov
                .Item("et_totprov") = oTestata.dTotprov
                .Item("et_totprov2") = oTestata.dTotprov2
                .Item("et_totdoc") = oTestata.dTotdoc
                For i As Integer = 1 To 8
                    .Item("et_codiva_" & i) = oTestata.nCodiva(i - 1)
                    .Item("et_imponib_" & i) = oTestata.dImponib(i - 1)
                    .Item("et_imposta_" & i) = oTestata.dImposta(i - 1)
                Next
            End With
            For i As Integer = 1 To 20
                dttETC.Rows(0)("tm_ccontr_" & i) = oTestata.nCcontr(i - 1)
                dttETC.Rows(0)("tm_impcont_" & i) = oTestata.dImpocont(i - 1)
            Next
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Completes a line of dttEC with its value: price x quantity / price unit, less the cascaded
    ''' discounts and the value discount, times the header discounts, rounded to the amounts' decimals.
    ''' </summary>
    Public Overridable Sub SettaValoriRiga(ByVal dtrRiga As DataRow)
        Try
            Dim dPerqta As Decimal = NTSCDec(dtrRiga("ec_perqta"))
            If dPerqta = 0 Then dPerqta = 1
            Dim dValore As Decimal = NTSCDec(dtrRiga("ec_prezzo")) * NTSCDec(dtrRiga("ec_quant")) / dPerqta
            For Each strSconto As String In {"ec_scont1", "ec_scont2", "ec_scont3", "ec_scont4", "ec_scont5", "ec_scont6", "ec_scontp"}
                dValore = dValore * (100 - NTSCDec(dtrRiga(strSconto))) / 100
            Next
            dValore = ArrDbl(dValore - NTSCDec(dtrRiga("ec_scontv")), oApp.NDecImporti)
            For Each strSconto As String In {"et_scont1", "et_scont2", "et_scopag"}
                dValore = dValore * (100 - NTSCDec(dttET.Rows(0)(strSconto))) / 100
            Next
            dtrRiga("ec_valore") = ArrDbl(dValore, oApp.NDecImporti)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

End Class

''' <summary>
''' Sales-document module: the warehouse document of the sales cycle.
''' </summary>
Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    ''' <summary>
    ''' Brings a saved receipt, whose header is handed with tm_ names, into the current document:
    ''' its lines are added to dttEC under the current document's key.
    ''' </summary>
    Public Overridable Sub ImportaCorrispettivoInFatFigurativa(ByVal dttTestaCorr As DataTable)
        Try
            Dim dttTesta As New DataTable, dttRighe As New DataTable
            With dttTestaCorr.Rows(0)
                If Not oArchivio.Leggi(strDittaCorrente, NTSCStr(.Item("tm_tipork")), NTSCInt(.Item("tm_anno")), NTSCStr(.Item("tm_serie")), _
                                       NTSCInt(.Item("tm_numdoc")), dttTesta, dttRighe) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Corrispettivo |" & NTSCInt(.Item("tm_numdoc")) & "| inesistente")))
                    Return
                End If
            End With
            For Each dtrRiga As DataRow In dttRighe.Rows
                Dim dtrNuova As DataRow = dttEC.NewRow
                For Each dtc As DataColumn In dttRighe.Columns
                    Select Case dtc.ColumnName
                        ' The goods left with the receipt: the lines come without their warehouse causale, so they move no stock again.
                        Case "codditt", "ec_tipork", "ec_anno", "ec_serie", "ec_numdoc", "ec_causale"
                        Case Else : dtrNuova(dtc.ColumnName) = dtrRiga(dtc)
                    End Select
                Next
                dttEC.Rows.Add(dtrNuova)
            Next
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

End Class

''' <summary>
''' Where a module keeps its documents: the header and lines tables, their prefixes, and the names
''' of the number and date columns there. In memory the header is et_, the lines ec_, the number
''' et_numdoc/ec_numdoc and the date et_datdoc.
''' </summary>
Public Class ArchivioDocumenti
    Private oDal As CLD__BASE
    Private strTabT As String, strPrefT As String, strTabC As String, strPrefC As String
    Private strNum As String, strDat As String

    Public Sub New(ByVal oDal As CLD__BASE, ByVal strTabT As String, ByVal strPrefT As String, ByVal strTabC As String, ByVal strPrefC As String, _
                   ByVal strNum As String, ByVal strDat As String)
        Me.oDal = oDal
        Me.strTabT = strTabT : Me.strPrefT = strPrefT
        Me.strTabC = strTabC : Me.strPrefC = strPrefC
        Me.strNum = strNum : Me.strDat = strDat
    End Sub

    Private Function Condizione(ByVal strPref As String) As String
        Return " WHERE codditt = @p0 AND " & strPref & "tipork = @p1 AND " & strPref & "anno = @p2 AND " & strPref & "serie = @p3 AND " & strPref & strNum & " = @p4"
    End Function

    ''' <summary>Renames the columns from one set of names to the other (number and date included).</summary>
    Private Sub Rinomina(ByVal dtt As DataTable, ByVal strDa As String, ByVal strA As String, ByVal strNumDa As String, ByVal strNumA As String, _
                         ByVal strDatDa As String, ByVal strDatA As String)
        For Each dtc As DataColumn In dtt.Columns
            If dtc.ColumnName = strDa & strNumDa Then
                dtc.ColumnName = strA & strNumA
            ElseIf dtc.ColumnName = strDa & strDatDa Then
                dtc.ColumnName = strA & strDatA
            ElseIf dtc.ColumnName.StartsWith(strDa) Then
                dtc.ColumnName = strA & dtc.ColumnName.Substring(strDa.Length)
            End If
        Next
    End Sub

    ''' <summary>The empty header and lines, with the database defaults, under the in-memory names.</summary>
    Public Sub Struttura(ByRef dttET As DataTable, ByRef dttEC As DataTable)
        Dim ds As New DataSet
        oDal.GetTableStructure(strTabT, False, dttET)
        oDal.GetTableStructure(strTabC, False, dttEC)
        ds.Tables.Add(dttET)
        ds.Tables.Add(dttEC)
        oDal.SetTableDefaultValueFromDB(strTabT, ds)
        oDal.SetTableDefaultValueFromDB(strTabC, ds)
        ds.Tables.Clear()
        Rinomina(dttET, strPrefT, "et_", strNum, "numdoc", strDat, "datdoc")
        Rinomina(dttEC, strPrefC, "ec_", strNum, "numdoc", strDat, "datdoc")
        dttET.TableName = "ET"
        dttEC.TableName = "EC"
    End Sub

    ''' <summary>Reads header and lines into the given tables; True when the document exists.</summary>
    Public Function Leggi(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNum As Integer, _
                          ByVal dttET As DataTable, ByVal dttEC As DataTable) As Boolean
        Dim dtt As DataTable = oDal.OpenRecordset("SELECT * FROM " & strTabT & Condizione(strPrefT), strDitta, strTipork, nAnno, strSerie, lNum)
        Rinomina(dtt, strPrefT, "et_", strNum, "numdoc", strDat, "datdoc")
        dttET.Merge(dtt, False, MissingSchemaAction.Add)
        dtt = oDal.OpenRecordset("SELECT * FROM " & strTabC & Condizione(strPrefC) & " ORDER BY " & strPrefC & "riga", strDitta, strTipork, nAnno, strSerie, lNum)
        Rinomina(dtt, strPrefC, "ec_", strNum, "numdoc", strDat, "datdoc")
        dttEC.Merge(dtt, False, MissingSchemaAction.Add)
        Return dttET.Rows.Count > 0
    End Function

    Public Function Esiste(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNum As Integer) As Boolean
        Return oDal.OpenRecordset("SELECT 1 FROM " & strTabT & Condizione(strPrefT), strDitta, strTipork, nAnno, strSerie, lNum).Rows.Count > 0
    End Function

    Public Sub Cancella(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNum As Integer)
        oDal.Execute("DELETE FROM " & strTabC & Condizione(strPrefC), strDitta, strTipork, nAnno, strSerie, lNum)
        oDal.Execute("DELETE FROM " & strTabT & Condizione(strPrefT), strDitta, strTipork, nAnno, strSerie, lNum)
    End Sub

    ''' <summary>Writes header and lines under the database names.</summary>
    Public Sub Scrivi(ByVal dttET As DataTable, ByVal dttEC As DataTable)
        Dim dtt As DataTable = dttET.Copy
        Rinomina(dtt, "et_", strPrefT, "numdoc", strNum, "datdoc", strDat)
        oDal.ScriviRighe(strTabT, dtt, "", "")
        dtt = dttEC.Copy
        Rinomina(dtt, "ec_", strPrefC, "numdoc", strNum, "datdoc", strDat)
        oDal.ScriviRighe(strTabC, dtt, "", "")
    End Sub

End Class
