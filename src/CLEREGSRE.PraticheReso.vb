' Methods of the partial class CLEREGSRE that fill a return record and prepare sales documents
' from the header table dttEt and the line table dttEc. Customer data goes into a record row,
' either from the header or from an ANAGRA lookup, and the lines are checked for return status. A
' deposit document is built from an earlier document, rows are imported from other documents with
' optional reference notes, and articles are added one at a time. Print choices come from personal
' settings read through LeggiPers. Database work goes through oCldGsre, and most methods report
' errors with GestError.
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    ''' <summary>
    ''' Reads dttEt.Rows(0), so the header row must exist. When et_conto equals lClienteGenerico,
    ''' the data comes from the header's own et_an* fields. Only name, address, postcode, city,
    ''' province and fiscal code are filled in that case, so pr_pariva, pr_telef, pr_fax and
    ''' pr_email keep what the row already held. Errors are logged through GestError and are not
    ''' rethrown.
    ''' </summary>
    Public Overridable Sub CompilaDatiClientePraticaReso(ByVal dtrPratica As DataRow)
        Try
            If lClienteGenerico = NTSCInt(dttEt.Rows(0).Item("et_conto")) Then
                With dttEt.Rows(0)
                    dtrPratica("pr_cognome") = .Item("et_andescr1")
                    dtrPratica("pr_nome") = .Item("et_andescr2")
                    ' pr_ragsoc joins both description lines with one space. For example, "ROSSI"
                    ' and "MARIO" give "ROSSI MARIO".
                    dtrPratica("pr_ragsoc") = NTSCStr(.Item("et_andescr1")) & " " & NTSCStr(.Item("et_andescr2"))
                    dtrPratica("pr_indir") = .Item("et_anindir")
                    dtrPratica("pr_cap") = .Item("et_ancap")
                    dtrPratica("pr_citta") = .Item("et_ancitta")
                    dtrPratica("pr_prov") = .Item("et_anprov")
                    dtrPratica("pr_codfis") = .Item("et_ancodfis")
                End With
            Else
                Dim dttClie As New DataTable
                ' Loads the account from ANAGRA into dttClie. The block below reads Rows(0), so
                ' the lookup is expected to return at least one row.
                oCldGsre.ValCodiceDb(NTSCStr(dttEt.Rows(0).Item("et_conto")), strDittaCorrente, "ANAGRA", "N", "", dttClie, "", "", "")
                With dttClie.Rows(0)
                    dtrPratica("pr_cognome") = .Item("an_cognome")
                    dtrPratica("pr_nome") = .Item("an_nome")
                    dtrPratica("pr_ragsoc") = .Item("an_descr1")
                    dtrPratica("pr_indir") = .Item("an_indir")
                    dtrPratica("pr_cap") = .Item("an_cap")
                    dtrPratica("pr_citta") = .Item("an_citta")
                    dtrPratica("pr_prov") = .Item("an_prov")
                    dtrPratica("pr_codfis") = .Item("an_codfis")
                    dtrPratica("pr_pariva") = .Item("an_pariva")
                    dtrPratica("pr_telef") = .Item("an_telef")
                    dtrPratica("pr_fax") = .Item("an_faxtlx")
                    dtrPratica("pr_email") = .Item("an_email")
                End With
            End If
        Catch Err As Exception
            Dim strApp As String = GestError(Err, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
        End Try
    End Sub

    ''' <summary>
    ''' True only when there is at least one line and every line has xxo_reso set to 'R' or 'D'. A
    ''' null value counts as a failing row. On an error that is not thrown, the function ends
    ''' without a Return and so yields False.
    ''' </summary>
    Public Overridable Function VerificaPraticaDiReso() As Boolean
        Try
            Return dttEc.Rows.Count > 0 AndAlso dttEc.Select("xxo_reso IS NULL OR (xxo_reso <> 'R' AND xxo_reso <> 'D')").Length = 0
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes the document to the data layer and returns its number. If an error is reported as an
    ''' event and not thrown, the result is 0.
    ''' </summary>
    Public Overridable Function ProgrMovCassaDaDoc(ByVal oDoc As NTSDoc) As Integer
        Try
            Return oCldGsre.ProgrMovCassaDaDoc(oDoc)
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Overridable Function GetPagamentoContanti() As Integer
        Dim lPagamentoContanti As Integer = 0
        Try
            ' lPagamentoContanti is passed to the data layer and is returned as it stands, so it
            ' stays 0 unless the call assigns it. The lookup uses tb_codrepc from the first row of
            ' dttPC.
            oCldGsre.GetPagamentoContanti(lPagamentoContanti, "", strDittaCorrente, NTSCStr(dttPC.Rows(0).Item("tb_codrepc")))
            Return lPagamentoContanti
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Makes the current header a type "A" document for the same account and card as dttOld. It
    ''' then adds a single descriptive line that carries dAcconto as its price.
    ''' </summary>
    Public Overridable Sub PredisponiDocumentoAcconto(ByVal dttOld As DataTable, ByVal dAcconto As Decimal)
        Dim dttTmp As DataTable = Nothing
        Try
            With dttEt.Rows(0)
                .Item("et_conto") = dttOld.Rows(0).Item("et_conto")
                lTessera = NTSCInt(dttOld.Rows(0).Item("et_codtes"))
                .Item("et_tipork") = "A"
                ' The document subtype changes only when the RetailDefTipobfAcc setting exists.
                ' Otherwise et_tipobf keeps its current value.
                If LeggiPers("RetailDefTipobfAcc", dttTmp) Then .Item("et_tipobf") = dttTmp.Rows(0).Item("val")

                ' Builds the reference from the old document's number, its series after a
                ' backslash when the series is not blank, and its date. For example, number 125
                ' with series "B" gives "Imp. cl. |125\B| del |…|".
                .Item("et_riferim") = oApp.Tr(Me, 130868829852760034, "Imp. cl. |" & NTSCInt(dttOld.Rows(0).Item("et_numcom")) & "" & NTSCStr(IIf(NTSCStr(dttOld.Rows(0).Item("et_serie")).Trim = "", "", "\" & NTSCStr(dttOld.Rows(0).Item("et_serie")))) & "| del |" & NTSCDate(dttOld.Rows(0).Item("et_datcom")).ToShortDateString() & "|")
            End With

            dttEc.Rows.Add()
            ' The new line is written through Rows(0), so this expects dttEc to be empty before
            ' the call. Otherwise an existing line would be changed instead.
            With dttEc.Rows(0)
                .Item("ec_codart") = "D"
                .Item("ec_quant") = 1
                .Item("ec_descr") = NTSCStr(dttEt.Rows(0).Item("et_riferim"))
                ' When et_scorpo is "S", the amount goes into ec_preziva, otherwise into
                ' ec_prezzo.
                If NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "S" Then
                    .Item("ec_preziva") = dAcconto
                Else
                    .Item("ec_prezzo") = dAcconto
                End If
            End With
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing array counts as success with nothing imported. Each source row becomes a new line
    ''' at the end of dttEc, so existing lines stay in place.
    ''' </summary>
    Public Overridable Function ImportaPrecAcquisti(ByVal dtrImport() As DataRow) As Boolean
        Try
            If dtrImport Is Nothing Then Return True

            Dim dtrImp As DataRow
            For Each dtrImp In dtrImport
                dttEc.Rows.Add()
                With dttEc.Rows(dttEc.Rows.Count - 1)
                    .Item("ec_codart") = dtrImp.Item("mm_codart")
                    ' A blank or whitespace xx_taglia leaves ec_tctaglia untouched on the new
                    ' line.
                    If NTSCStr(dtrImp.Item("xx_taglia")).Trim <> "" Then
                        .Item("ec_tctaglia") = dtrImp.Item("xx_taglia")
                    End If
                    ImportaPrecAcquisti_RifDoc(dttEc.Rows(dttEc.Rows.Count - 1), dtrImp)
                End With
            Next

            Return True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes a reference note on the line only when bRifDocStoricoInNote is set. Otherwise it just
    ''' returns True.
    ''' </summary>
    Public Overridable Function ImportaPrecAcquisti_RifDoc(ByVal dtrEc As DataRow, ByVal dtrRow As DataRow) As Boolean
        Try
            If bRifDocStoricoInNote Then
                Dim strNote As String = oApp.Tr(Me, 129633344728441605, "Rif. a ")
                ' A mm_tipork code not listed here adds no label, so the note goes straight from
                ' the prefix to the year part.
                Select Case NTSCStr(dtrRow("mm_tipork"))
                    Case "A" : strNote &= oApp.Tr(Me, 129633350294527230, "Fattura Imm.emessa")
                    Case "B" : strNote &= oApp.Tr(Me, 129633350303432967, "D.D.T.emesso")
                    Case "C" : strNote &= oApp.Tr(Me, 129633350309838848, "Corrispettivo")
                    Case "E" : strNote &= oApp.Tr(Me, 129633350322806851, "Nota di Addeb. emessa")
                    Case "F" : strNote &= oApp.Tr(Me, 129633350330462660, "Ric.Fiscale Emessa")
                    Case "I" : strNote &= oApp.Tr(Me, 129633350337337264, "Riemissione Ric.Fiscali")
                    Case "J" : strNote &= oApp.Tr(Me, 129633350344211868, "Nota Accr.ricevuta")
                    Case "L" : strNote &= oApp.Tr(Me, 129633350350461508, "Fattura Imm.ricevuta")
                    Case "M" : strNote &= oApp.Tr(Me, 129633346296476281, "D.D.T.ricevuto")
                    Case "N" : strNote &= oApp.Tr(Me, 129633350356242425, "Nota Accr.emessa")
                    Case "S" : strNote &= oApp.Tr(Me, 129633350362960788, "Fatt.Ric.Fisc.Emessa")
                    Case "T" : strNote &= oApp.Tr(Me, 129633350369835392, "Carico da produz.")
                    Case "U" : strNote &= oApp.Tr(Me, 129633350377022478, "Scarico a produz.")
                    Case "W" : strNote &= oApp.Tr(Me, 129633350382959636, "Nota di prelievo")
                    Case "Z" : strNote &= oApp.Tr(Me, 129633350392646578, "Bolla di mov. interna")
                End Select

                ' The series follows the number after a slash when it is not blank. For example,
                ' number 45, series "A", row 3 give "… num. |45/A| riga |3|". Any earlier ec_note
                ' is replaced, not appended to.
                strNote &= oApp.Tr(Me, 129633347423130132, " anno |" & NTSCInt(dtrRow("mm_anno")) & "| num. |" & NTSCInt(dtrRow("mm_numdoc")) & NTSCStr(IIf(NTSCStr(dtrRow("mm_serie")).Trim = "", "", "/" & NTSCStr(dtrRow("mm_serie")))) & "| riga |" & NTSCInt(dtrRow("mm_riga")) & "|")
                dtrEc("ec_note") = strNote
            End If

            Return True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Overridable Sub CaricaConfigurazionePulsanti()
        Try
            ' The configuration depends on the current company and on tb_codstab and tb_codrere in
            ' the first row of dttReparto. The result replaces dttConfPulsanti.
            dttConfPulsanti = oCldGsre.CaricaConfigurazionePulsanti(strDittaCorrente, NTSCInt(dttReparto.Rows(0).Item("tb_codstab")), NTSCInt(dttReparto.Rows(0).Item("tb_codrere")))
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Appends a line for the current company, sets the quantity first and the article code second.
    ''' Errors are logged and not rethrown.
    ''' </summary>
    Public Overridable Sub AggiungiArticolo(ByVal strCodart As String, ByVal dQuant As Decimal)
        Try
            dttEc.Rows.Add()
            With dttEc.Rows(dttEc.Rows.Count - 1)
                ' The placeholder "." is written first, so the next write changes the value unless
                ' the company code is itself ".".
                .Item("codditt") = "."
                .Item("codditt") = strDittaCorrente
                bInValidazArtico = True
                ' bInValidazArtico is raised only while the quantity is set. A zero dQuant leaves
                ' ec_quant at whatever the new row holds.
                If dQuant <> 0 Then .Item("ec_quant") = dQuant
                bInValidazArtico = False
                Dim bNoModifQuantSuColli As Boolean = Me.bNoModifQuantSuColli
                Dim lNoModifQuantSuColli As Integer = Me.lNoModifQuantSuColli
                ' The two colli settings are saved, forced to True and 1 while ec_codart is
                ' assigned, and then restored to the caller's values.
                Me.bNoModifQuantSuColli = True
                Me.lNoModifQuantSuColli = 1
                .Item("ec_codart") = strCodart
                Me.bNoModifQuantSuColli = bNoModifQuantSuColli
                Me.lNoModifQuantSuColli = lNoModifQuantSuColli
            End With
        Catch Err As Exception
            Dim strApp As String = GestError(Err, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
        End Try
    End Sub

    ''' <summary>
    ''' Decides which outputs to produce and returns them through the three ByRef flags. In the
    ''' non-receipt branch, only bPrnDoc may change, and bPrnScontrino keeps the caller's value.
    ''' </summary>
    Public Overridable Sub DecidiStampeDaGenerazioneVeloce(ByRef bPrnScontrino As Boolean, ByRef bPrnDoc As Boolean, ByRef bPrnScreen As Boolean)
        Dim dttTmp As New DataTable
        Try
            Dim strTipork As String = NTSCStr(dttEt.Rows(0).Item("et_tipork"))
            ' Receipt printing needs a receipt-type document, a nonzero tb_codreec, et_scorpo "S"
            ' and a real station. An empty et_tipork also passes the IndexOf test, because
            ' searching for an empty string returns 0.
            If ((strTipork = "N" AndAlso RegistratoreAccreditiAbilitati()) OrElse strTipoRkStampaScontrino.IndexOf(strTipork) > -1) AndAlso NTSCInt(dttPC.Rows(0).Item("tb_codreec")) <> 0 AndAlso NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "S" AndAlso Not bPCFittizio Then
                bPrnScontrino = True
                bPrnDoc = False
                bPrnScreen = False
                ' Receipt-only is the default. RetailPriorStampa "D" switches to the document, "E"
                ' selects both, and each choice can then be overridden by the RetailStp*Sel
                ' settings. For example, "E" with RetailStpScontrinoSel False prints only the
                ' document.
                If LeggiPers("RetailPriorStampa", dttTmp) Then
                    Select Case NTSCStr(dttTmp.Rows(0).Item("val"))
                        Case "D"
                            bPrnScontrino = False : bPrnDoc = True
                            If LeggiPers("RetailStpDocuSel", dttTmp) Then
                                bPrnDoc = dttTmp.Rows(0).Item("val")
                            End If
                        Case "E"
                            bPrnScontrino = True : bPrnDoc = True
                            If LeggiPers("RetailStpScontrinoSel", dttTmp) Then
                                bPrnScontrino = dttTmp.Rows(0).Item("val")
                            End If
                            If LeggiPers("RetailStpDocuSel", dttTmp) Then
                                bPrnDoc = dttTmp.Rows(0).Item("val")
                            End If
                        Case Else
                            bPrnScontrino = True : bPrnDoc = False
                            If LeggiPers("RetailStpScontrinoSel", dttTmp) Then
                                bPrnScontrino = dttTmp.Rows(0).Item("val")
                            End If
                    End Select
                End If
            Else
                If LeggiPers("RetailStpDocuSel", dttTmp) Then
                    bPrnDoc = dttTmp.Rows(0).Item("val")
                End If
            End If
            ' The on-screen flag is read only when a document print is chosen. Otherwise
            ' bPrnScreen keeps the value it already had.
            If bPrnDoc AndAlso LeggiPers("RetailStpVideoSel", dttTmp) Then
                bPrnScreen = dttTmp.Rows(0).Item("val")
            End If
        Catch Err As Exception
            Dim strApp As String = GestError(Err, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
        End Try
    End Sub

End Class
