' Checks a sale line against a minimum-price list and saves or deletes the current retail comanda
' or document. TestListinoMinimo reads settings through LeggiPers, gets the minimum price from the
' commercial-conditions engine and puts it on the document's VAT basis. It applies an optional
' markup, compares the result with the row's unit value, then informs, asks for authorisation or
' rejects the row. SalvaComanda and CancellaComanda branch on strTipo: "C" goes to
' oCldGsre.SalvaComanda on dsShared, while "D" and "O" go to GeneraDocumento or CancellaDocumento.
' All methods read header row 0 of dttEt and share one error path; when the Catch does not
' rethrow, the function returns the Boolean default, False.
Imports SytaVan.CLN__STD
Imports SytaVan.CLN__CO
Imports System.Data.Common
Imports System.Drawing.Color

Partial Public Class CLEREGSRE
    Inherits CLERECORE
    '--------------------------

#Region "WEB Specific"
#Region "Proprietà "
    '--------------------------
    'Dichiarazione dei componenti della classe 
    '--------------------------
    '--------------------------
#End Region

#Region "Metodi "
    '--------------------------
    Public Overridable Function TestListinoMinimo(ByRef dtrRow As DataRow) As Boolean
        Dim dPrezzo As Decimal
        Dim dtList As New DataTable
        Dim dttItemMQ As New DataTable
        Dim nCodProm As Integer
        Dim strFld As String
        Dim oCond As NTSCondCommerciali
        Dim dResto As Decimal
        Dim bStopOnError As Boolean
        Dim bTemp As Boolean
        Try
            ' Each early exit returns True, so the row passes: code "D", zero quantity, ec_stasino
            ' not "S", a return row (xxo_reso "R" or "D") or a gift row (xxo_gift not "N"). The
            ' zero-quantity exit also keeps the later division by ec_quant from running with zero.
            If NTSCStr(dtrRow("ec_codart")) = "D" Then Return True
            If NTSCDec(dtrRow("ec_quant")) = 0 Then Return True

            If NTSCStr(dtrRow("ec_stasino")) <> "S" Then
                Return True
            End If

            If NTSCStr(dtrRow("xxo_reso")) = "R" Or NTSCStr(dtrRow("xxo_reso")) = "D" Then Return True
            If NTSCStr(dtrRow("xxo_gift")) <> "N" Then Return True

            ' In bModGPE mode the promotion code -1 is passed instead of the row's own ec_codtpro,
            ' and bRetail is set on the input further down.
            If bModGPE Then
                nCodProm = -1
            Else
                nCodProm = NTSCInt(dtrRow("ec_codtpro"))
            End If
            ' Picks the row field that holds the line value: ec_valore for documents with
            ' et_scorpo "N", xxo_valoreiva otherwise. The minimum price is later brought to the
            ' same VAT basis before the two are compared.
            If NTSCStr(dttEt.Rows(0)("et_scorpo")) = "N" Then
                strFld = "ec_valore"
            Else
                strFld = "xxo_valoreiva"
            End If

            ' The check runs only when RetailListPrzMin is read. Its val column is the minimum
            ' list number, passed as nListino.
            If LeggiPers("RetailListPrzMin", dtList) Then
                LeggiPers("RetailApplicaListinoPrzMin", dttItemMQ)
                    If dttItemMQ.Rows.Count > 0 Then
                        'val = 0 -> '1: Articolo non presente nel regole di vendita' relative al listino indicato.
                        '   = 1 -> '2: Se sul codice articolo sono indicate regole di vendita allora eseguire le validazioni previste'.
                        '   = 2 -> '3: Se non è indicato un codice articolo specifico, riportare il valore minimo indicato sul listino.'
                        bStopOnError = NTSCInt(dttItemMQ.Rows(0)("val")) <> 0
                        ' bTemp is True only for mode 2. In that mode a price below the minimum
                        ' raises an info message and the row still passes.
                        bTemp = NTSCInt(dttItemMQ.Rows(0)("val")) = 2
                    Else
                        ' With no RetailApplicaListinoPrzMin row, the check runs whenever the
                        ' minimum list number is not 0.
                        bStopOnError = NTSCInt(dtList.Rows(0)("val")) <> 0
                    End If
                If bStopOnError Then
                    ' The engine is asked for a price valuation ("P") with promotions considered.
                    ' It uses the document date from et_datcom and the row's unit of measure,
                    ' phase, quantity and packs; the result comes back in OutputPrezzo.dPrezzo.
                    oCond = IstanziaNTSCondCommerciali()
                    oCond.bCalcolaPrezzo = True
                    With oCond
                        .Input.strDitta = strDittaCorrente
                        .Input.strCodart = NTSCStr(dtrRow("ec_codart"))
                        .Input.nListino = NTSCInt(dtList.Rows(0)("val"))
                        .Input.bGestionePrezzi = bGestionePrezzi
                        .Input.strUnmis = NTSCStr(dtrRow("ec_unmis"))
                        .Input.strUmp = NTSCStr(dtrRow("ec_ump"))
                        .Input.nFase = NTSCInt(dtrRow("ec_fase"))
                        .Input.strTipoval = "P" 'Prendiamo la Valutazione a prezzo
                        .Input.bConspromo = True
                        .Input.nCodpromo = nCodProm
                        If bModGPE Then .Input.bRetail = True
                        .Input.dtDatdoc = NTSCDate(dttEt.Rows(0)("et_datcom")) 'In questo contesto la data valida è la data doc
                        .Input.bPrezziPerUnmis = (NTSCStr(dtrRow("ec_umprz")) = "S")
                        .Input.bConsideraPrezziUnmis = True
                        .Input.dQuant = NTSCDec(dtrRow("ec_quant"))
                        .Input.dColli = NTSCDec(dtrRow("ec_colli"))
                    End With
                    ' If oCleComm is not a CLELBMENU, DirectCast throws and control goes to the
                    ' Catch.
                    DirectCast(oCleComm, CLELBMENU).CercaCondCommerciali(oCond)
                    dPrezzo = oCond.OutputPrezzo.dPrezzo

                    If dtList.Rows.Count > 0 Then
                        'Bisogna portare il listino minimo al listino documento
                        'Scorporo !
                        GetListino(NTSCInt(dtList.Rows(0)("val")))

                        ' After this call, dttItemMQ row 0 is read for the article's ar_codiva,
                        ' which the VAT conversions below use.
                        ValidaCodiceArticolo(NTSCStr(dtrRow("ec_codart")), "", dttItemMQ)
                        If dttList.Rows.Count > 0 Then
                            ' When the list's tb_ivato flag equals et_scorpo, the price is kept as
                            ' it is. Otherwise VAT is removed for "N" documents and added for "S"
                            ' documents. Any remainder from the removal is left in dResto.
                            If NTSCStr(dttList.Rows(0)("tb_ivato")) = NTSCStr(dttEt.Rows(0)("et_scorpo")) Then
                            ElseIf NTSCStr(dttEt.Rows(0)("et_scorpo")) = "N" Then
                                'Se dobbiamo usare il listino minimo scorporato, ma il documento è ivato -> lo scorporo
                                dPrezzo = ScorporaIva(dPrezzo, NTSCInt(dttItemMQ.Rows(0)("ar_codiva")), dResto)
                            ElseIf NTSCStr(dttEt.Rows(0)("et_scorpo")) = "S" Then
                                dPrezzo = AggiungiIva(dPrezzo, NTSCInt(dttItemMQ.Rows(0)("ar_codiva")))
                            End If
                        Else
                            ' With no row in dttList, the price is treated as net, so VAT is added
                            ' only for "S" documents.
                            If NTSCStr(dttEt.Rows(0)("et_scorpo")) = "S" Then
                                dPrezzo = AggiungiIva(dPrezzo, NTSCInt(dttItemMQ.Rows(0)("ar_codiva")))
                            End If
                        End If

                    End If
                    ' Optional percentage markup on the minimum. For example, val 10 turns 50.00
                    ' into 50.00 × 1.10 = 55.00; a val of 0 leaves the price unchanged.
                    If LeggiPers("RetailRicaricoListino", dttItemMQ) Then
                        If NTSCDec(dttItemMQ.Rows(0)("val")) <> 0 Then
                            dPrezzo *= 1 + (NTSCDec(dttItemMQ.Rows(0)("val")) / 100)
                        End If
                    End If
                    ' The unit value is the line value divided by ec_quant and multiplied by
                    ' ec_perqta. For example, a line value of 90, quantity 3 and ec_perqta 1 give
                    ' 30; with a minimum of 32 the row is below the minimum.
                    If dPrezzo > ArrDblEcc(NTSCDec(dtrRow.Item(strFld)) / NTSCDec(dtrRow.Item("ec_quant")) * NTSCDec(dtrRow.Item("ec_perqta")), 2) Then
                        ' There are three outcomes. In mode 2 an info message is raised and True
                        ' is returned. With bReqAuth, the row is rejected only when authorisation
                        ' is refused. Otherwise the row is always rejected.
                        If bTemp Then
                            ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 129887406777537326, "Sull'articolo |" & NTSCStr(dtrRow("ec_codart")) & "| si è scesi sotto il valore minimo consentito. (|" & NTSCDec(dPrezzo).ToString(oApp.FormatImporti) & "|)")))
                        ElseIf bReqAuth Then
                            ' When MsgBoxErrRetail returns True, execution falls through to Return
                            ' True and the row is accepted at its current price.
                            If Not MsgBoxErrRetail("RetailListPrzMin", dPrezzo.ToString, oApp.Tr(Me, 129466397531098915, "Sull'articolo |" & NTSCStr(dtrRow("ec_codart")) & "| si è scesi sotto il valore minimo consentito. (|" & NTSCDec(dPrezzo).ToString(oApp.FormatImporti) & "|)"), "=") Then
                                ' bRicaricaAlMimimo writes the minimum into ec_prezzo for net
                                ' documents and into ec_preziva otherwise. It also zeroes every
                                ' discount, so the new price is not reduced again.
                                If bRicaricaAlMimimo Then
                                    If NTSCStr(dttEt.Rows(0)("et_scorpo")) = "N" Then
                                        dtrRow("ec_prezzo") = dPrezzo
                                    Else
                                        dtrRow("ec_preziva") = dPrezzo
                                    End If
                                    dtrRow("ec_scont1") = 0
                                    dtrRow("ec_scont2") = 0
                                    dtrRow("ec_scont3") = 0
                                    dtrRow("ec_scont4") = 0
                                    dtrRow("ec_scont5") = 0
                                    dtrRow("ec_scont6") = 0
                                    dtrRow("ec_scontv") = 0
                                End If
                                Return False
                            End If
                        Else
                            ' Without authorisations enabled, the row is always rejected after the
                            ' warning. The price may be raised, with the discounts cleared as above.
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129464682418947370, "Sull'articolo |" & NTSCStr(dtrRow("ec_codart")) & "| si è scesi sotto il valore minimo consentito. (|" & NTSCDec(dPrezzo).ToString(oApp.FormatImporti) & "|)")))
                            If bRicaricaAlMimimo Then
                                If NTSCStr(dttEt.Rows(0)("et_scorpo")) = "N" Then
                                    dtrRow("ec_prezzo") = dPrezzo
                                Else
                                    dtrRow("ec_preziva") = dPrezzo
                                End If
                                dtrRow("ec_scont1") = 0
                                dtrRow("ec_scont2") = 0
                                dtrRow("ec_scont3") = 0
                                dtrRow("ec_scont4") = 0
                                dtrRow("ec_scont5") = 0
                                dtrRow("ec_scont6") = 0
                                dtrRow("ec_scontv") = 0
                            End If
                            Return False
                        End If
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            ' GestErrorCallThrow decides whether the error is rethrown as an NTSException or only
            ' reported as a remote event.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Function

    Public Overridable Function SalvaComanda(ByVal strState As String) As Boolean
        Try
            ' A document that cannot be modified, or a till that is not open, blocks the save
            ' without any message.
            If bDocNonModificabile Then Return False
            If bNoAperturaCassa Then Return False
            ' Stamps the current PC name on the header before any save path runs.
            dttEt.Rows(0)("et_codrepc") = strNomePc
            Select Case strTipo
                Case "C"
                    ' For a comanda, the first REPRATRESI row is given year 0 and the comanda
                    ' number from et_numcom before dsShared is saved, which ties it to the
                    ' comanda.
                    If dsShared.Tables("REPRATRESI").Rows.Count > 0 Then
                        dsShared.Tables("REPRATRESI").Rows(0)("pr_anno") = 0
                        dsShared.Tables("REPRATRESI").Rows(0)("pr_numdoc") = dttEt.Rows(0)("et_numcom")
                    End If
                    ' strState is passed through unchanged to the data layer.
                    If Not oCldGsre.SalvaComanda(strDittaCorrente, dsShared, strState) Then Return False
                Case "D"
                    ' "D" and "O" both call GeneraDocumento(True). Any other strTipo saves nothing
                    ' and still returns True.
                    If Not GeneraDocumento(True) Then Return False
                Case "O"
                    If Not GeneraDocumento(True) Then Return False
            End Select
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Function

    Public Overridable Function CancellaComanda() As Boolean
        Try
            If bDocNonModificabile Then Return False
            If bNoAperturaCassa Then Return False
            Select Case strTipo
                Case "C"
                    ' A comanda is deleted by saving dsShared with state "D", not by removing it.
                    If Not oCldGsre.SalvaComanda(strDittaCorrente, dsShared, "D") Then Return False
                Case "D"
                    If Not CancellaDocumento() Then Return False
                Case "O"
                    If Not CancellaDocumento() Then Return False
            End Select
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try

    End Function

    ''' <summary>
    ''' Deletes a document by reopening it with its own engine and saving it with state "D". Linked
    ''' records are then removed, and each step that fails stops the sequence with False.
    ''' </summary>
    Public Overridable Function CancellaDocumento() As Boolean
        Try
            Dim dsTemp As New DataSet
            If bNoAperturaCassa Then Return False
            ' Permission and cash-closure checks run before anything is opened. Each one reports
            ' its message and returns False.
            If bNoModifica Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129633420352812041, "L'utente non dispone dei permessi per cancellare il documento.")))  'La cancellazione di un documento non è permessa.
                Return False
            End If
            If bBloccoDocumentoInChiusura Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129811370686044090, "Non è possibile cancellare documenti inseriti in una chiusura si cassa.")))
                Return False
            End If
            Select Case NTSCStr(dttEt.Rows(0)("et_tipork"))
                Case "A", "B", "C", "Z", "N", "F", "S"
                    InitExtBoll()
                    ' The document is reopened by et_numcom into dsTemp. If it cannot be opened,
                    ' nothing has been changed yet.
                    If oCleBoll.ApriDoc(strDittaCorrente, False, NTSCStr(dttEt.Rows(0)("et_tipork")), NTSCInt(dttEt.Rows(0)("et_anno")), NTSCStr(dttEt.Rows(0)("et_serie")), NTSCInt(dttEt.Rows(0)("et_numcom")), dsTemp) = False Then Return False
                    'Controllo Se ci sono accconf
                    AnnullaAccconf(oCleBoll.dttAccconf)
                    ' ResetVar runs first and the flags are set afterwards, so the following save
                    ' treats the header as changed and runs in the silent duplicate/generated
                    ' mode.
                    oCleBoll.ResetVar()
                    oCleBoll.bHasChangesET = True
                    oCleBoll.bInCreaDocDaGnor = True
                    oCleBoll.bInDuplicadoc = True
                    oCleBoll.bInApriDocSilent = True
                    'Lo salvo come documento cancellato
                    If oCleBoll.SalvaDocumento("D") = False Then Return False
                    With oCleBoll.dttET.Rows(0)
                        'Cancello eventuale pratica di reso
                        If oCldGsre.CancellaPraticaDiReso(strDittaCorrente, NTSCStr(.Item("et_tipork")), NTSCInt(.Item("et_anno")), NTSCStr(.Item("et_serie")), NTSCInt(.Item("et_numdoc"))) = False Then Return False
                        'Cancellazione riga Carta Regalo GD
                        If oCldGsre.CancellaMovGiftCard(strDittaCorrente, NTSCStr(.Item("et_tipork")), NTSCInt(.Item("et_anno")), NTSCStr(.Item("et_serie")), NTSCInt(.Item("et_numdoc"))) = False Then Return False
                    End With
                    'Cancellazione rigia Punti
                    If oCldGsre.CancellaPunti(dttEt.Rows(0)) = False Then Return False

                ' Orders go through oCleGsor in the same reopen, annul and save-as-"D" sequence.
                ' This branch has no return-practice, gift-card or points cleanup.
                Case "R", "Q" 'xsor
                    InitExtGsor()
                    If oCleGsor.ApriOrdine(strDittaCorrente, False, NTSCStr(dttEt.Rows(0)("et_tipork")), NTSCInt(dttEt.Rows(0)("et_anno")), NTSCStr(dttEt.Rows(0)("et_serie")), NTSCInt(dttEt.Rows(0)("et_numcom")), dsTemp) = False Then Return False
                    'Controllo Se ci sono accconf
                    AnnullaAccconf(oCleGsor.dttAccconf)
                    oCleGsor.ResetVar()
                    oCleGsor.bHasChangesET = True
                    oCleGsor.bInCreaDocDaGnor = True
                    oCleGsor.bInDuplicadoc = True
                    oCleGsor.bInApriDocSilent = True
                    'Lo salvo come documento cancellato
                    If oCleGsor.SalvaOrdine("D") = False Then Return False
            End Select
            'Annullamento pagamenti con tessera prepagata
            With dttEt.Rows(0)
                ' Prepaid-card payments are annulled for every et_tipork, including types not
                ' listed above. The result of this call is not checked, so the method still
                ' returns True.
                oCldGsre.AnnullaPagamentiTesseraPrepagata(strDittaCorrente, NTSCStr(.Item("et_tipork")), NTSCInt(.Item("et_anno")), NTSCStr(.Item("et_serie")), NTSCInt(.Item("et_numcom")))
            End With
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Function
#End Region
#End Region
End Class
