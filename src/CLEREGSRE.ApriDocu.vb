' Loads an existing retail document into the given DataSet and prepares this object's state for
' viewing or editing it. ApriDocu resets its flags and calls a loader chosen by record type. If
' the header table dttEt then has a row, it derives price-visibility blocking, payment amounts,
' customer data, advance and cash-closure blocks, per-row article data and promotions, and finally
' decides whether editing is allowed. ApriComanda loads an order ticket and sets strTipo to "C",
' which ApriDocu's later branches read. ApriPraticaDiReso attaches a return-case table, and
' ElaboraDettaglioTaglie copies per-size quantities onto body rows.
Imports SytaVan.CLN__STD
Imports System.math
Imports System.data.OleDb


Partial Public Class CLEREGSRE
    Inherits CLERECORE

    'nella chiusura di cassa. Contiene il codice del comportamento ('S'->messaggio e blocco, 'N'->non fare nulla, 'I'->solo messaggio informativo)

    ' Variabili che servono per decidere se effettuare i calcoli aggiuntivi su videate modificate


    '----------------------------------------------
    ' ApriDocu
    ' Apre il documento se esiste
    '
    Public Overridable Function ApriDocu(ByVal strTipoRk As String, _
                                         ByVal lAnno As Integer, _
                                         ByVal strSerie As String, _
                                         ByVal lNum As Integer, _
                                         ByRef ds As DataSet) As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim strCoco1 As String = ""
        Dim dtt As DataTable
        Dim dttTpbf As DataTable
        Dim strFlacconto As String

        dtt = New DataTable
        dttTpbf = New DataTable


        Try
            ' These flags are cleared first so that blocks set while a previous document was open
            ' do not carry over to this one; later steps may set them again.
            bBlocchiAcconto = False
            bFatturaAcconto = False
            bBlocchiEvasioneImp = False
            bBloccoDocumentoInChiusura = False

            bHasChanges = False
            ' bInApertura and bCaricamentoDocumento stay True for the whole load and are cleared
            ' in the Finally block, even when loading fails.
            bInApertura = True
            bCalcolaColli = True
            bCalcolaPesoLordo = True
            bCalcolaPesoNetto = True
            bCaricamentoDocumento = True

            ' A blank type loads a comanda, the listed letters a document and "R"/"Q" an order.
            ' Any other value calls no loader, so the steps below work on whatever dttEt and dttEc
            ' already hold.
            Select Case strTipoRk
                Case " "
                    ApriComanda(lNum, ds)
                Case "A", "B", "C", "F", "N", "S", "F", "Z"
                    ApriDocumento(strTipoRk, lAnno, strSerie, lNum, ds)
                Case "R", "Q"
                    ApriOrdine(strTipoRk, lAnno, strSerie, lNum, ds)
            End Select

            ' Everything up to the matching End If needs a header row, because it reads
            ' dttEt.Rows(0) throughout.
            If dttEt.Rows.Count > 0 Then
                bBloccoVisPrezzi = False 'inizializzo la variabile relativa alla verifica di blocco prezzi
                CalcolaMoltiplicatoreScontiTestata()
                ' The setting holds comma-separated price-list numbers. For example, with "3, 7,"
                ' and et_listino 7, the trimmed " 7" matches and BLCVISPRZ is raised; the empty
                ' trailing entry is skipped by the blank test.
                If LeggiPers("RetailListiniNoPrezzi", dtt) Then
                    Dim strVal As String = NTSCStr(dtt.Rows(0).Item("val"))
                    Dim sVetString() As String
                    sVetString = strVal.Split(",")
                    For i = 0 To sVetString.Length - 1
                        If Not sVetString(i).Trim = "" And NTSCInt(sVetString(i).Trim) = NTSCInt(dttEt.Rows(0).Item("et_listino")) Then
                            ThrowRemoteEvent(New NTSEventArgs("BLCVISPRZ", ""))
                            bBloccoVisPrezzi = True
                        End If
                    Next
                End If
                ' When no listed price list matched, SBLVISPRZ is raised instead, so a block shown
                ' for an earlier document is lifted.
                If Not bBloccoVisPrezzi Then
                    ThrowRemoteEvent(New NTSEventArgs("SBLVISPRZ", ""))
                End If

                'Sbianco colonna "new" per gestire la modifica della data
                For i = 0 To dttEc.Rows.Count - 1
                    dttEc.Rows(i).Item("xxo_bnew") = "N"
                Next

                ' When both payment codes are equal and no amount is recorded against either, the
                ' first code is cleared. For example, codes 5 and 5 with et_pagato 0 and
                ' et_pagato2valu 0 leave et_codpaga at 0.
                If NTSCInt(dttEt.Rows(0).Item("et_codpaga")) = NTSCInt(dttEt.Rows(0).Item("et_codpaga2")) _
                                And NTSCDec(dttEt.Rows(0).Item("et_pagato")) = 0 _
                                And NTSCInt(dttEt.Rows(0).Item("et_pagato2valu")) = 0 Then
                    dttEt.Rows(0).Item("et_codpaga") = 0
                End If
                bPaga1Riba = False
                ' The payment code as it stands after the step above is looked up in TABPAGA, and
                ' the result goes into dttPaga1.
                oCldGsre.ValCodiceDb(NTSCStr(dttEt.Rows(0).Item("et_codpaga")), strDittaCorrente, "TABPAGA", "N", "", dttPaga1, "", "", "")
                If dttPaga1.Rows.Count > 0 Then
                    ' For any payment type other than 4, et_pagato is recomputed. If the total
                    ' exceeds et_pagato2 and the type is not Q or R, it becomes xx_dapagare minus
                    ' et_pagato2 (100 minus 30 gives 70); otherwise it becomes 0. Type 4 keeps the
                    ' loaded value.
                    If NTSCInt(dttPaga1.Rows(0).Item("tb_tippaga")) <> 4 Then
                        bPaga1Riba = True
                        If NTSCDec(dttEt.Rows(0).Item("et_totdoc")) > NTSCDec(dttEt.Rows(0).Item("et_pagato2")) _
                                    And NTSCStr(dttEt.Rows(0).Item("et_tipork")) <> "Q" _
                                    And NTSCStr(dttEt.Rows(0).Item("et_tipork")) <> "R" _
                                    And bPaga1Riba = True Then
                            dttEt.Rows(0).Item("et_pagato") = NTSCDec(dttEt.Rows(0).Item("xx_dapagare")) - NTSCDec(dttEt.Rows(0).Item("et_pagato2"))
                        Else
                            dttEt.Rows(0).Item("et_pagato") = 0
                        End If
                    End If
                End If

                ' dttClie must receive a row here, because the next lines read dttClie.Rows(0)
                ' without checking. A missing customer record ends up in the Catch block.
                oCldGsre.ValCodiceDb(NTSCStr(dttEt.Rows(0).Item("et_conto")), strDittaCorrente, "ANAGRA", "N", "", dttClie, "", "", "")


                lAgControp = NTSCInt(dttClie.Rows(0).Item("an_agcontrop"))


                nClscan = NTSCInt(dttClie.Rows(0).Item("an_clascon"))
                nClpran = NTSCInt(dttClie.Rows(0).Item("an_claprov"))


                AggiornaPuntiEPremi(NTSCInt(dttEt.Rows(0).Item("et_codtes")))

                ThrowRemoteEvent(New NTSEventArgs("DESCRCLIE", ""))

                ' The document type's tb_flacconto drives the advance flags: "E" sets
                ' bBlocchiAcconto, "S" sets bFatturaAcconto, and any other value leaves both
                ' False. Row 0 is read without a check, so the type must exist.
                oCldGsre.ValCodiceDb(NTSCStr(dttEt.Rows(0).Item("et_tipobf")), strDittaCorrente, "TABTPBF", "N", "", dttTpbf, "", "", "")
                strFlacconto = NTSCStr(dttTpbf.Rows(0).Item("tb_flacconto"))
                If strFlacconto = "E" Then
                    bBlocchiAcconto = True
                ElseIf strFlacconto = "S" Then
                    bFatturaAcconto = True
                End If
                ' Any body row with a positive ec_ornum sets bBlocchiEvasioneImp.
                If dttEc.Select("ec_ornum > 0").Length > 0 Then
                    bBlocchiEvasioneImp = True
                End If

                ' Determino la descrizione del pagamento versato.
                oCldGsre.ValCodiceDb(NTSCStr(dttEt.Rows(0).Item("et_codpaga2")), strDittaCorrente, "TABPAGA", "N", strCoco1, Nothing, "", "", "")
                dttEt.Rows(0).Item("xx_codpaga2") = strCoco1

                ' calcolo dei punti cumulati su tessera
                oCldGsre.PuntiCollegati(strDittaCorrente, strTipoRk, lAnno, strSerie, lNum, dtt)
                ' When PuntiCollegati returns no rows, xx_totpunti is set to 0 rather than left
                ' null.
                If dtt.Rows.Count > 0 Then
                    dttEt.Rows(0).Item("xx_totpunti") = dtt.Rows(0).Item("punti")
                Else
                    dttEt.Rows(0).Item("xx_totpunti") = 0
                End If

                ' descrizione dell'utente incassante
                ImpostaDescrizioneScontrinoStampato(ds)


                For i = 0 To dttEc.Rows.Count - 1
                    SettaValoriRiga(dttEc.Rows(i))

                    DeterminaReso(dttEc.Rows(i))

                    ' A fresh table is created for each row, so article data found for an earlier
                    ' row cannot be copied onto a row whose article is not found.
                    Dim dttCodiva As DataTable

                    dttCodiva = New DataTable
                    ValidaCodiceArticolo(NTSCStr(dttEc.Rows(i).Item("ec_codart")), "", dttCodiva)
                    ' Group, subgroup and the column named by strColonnaArt62 are copied only when
                    ' the article lookup returns a row; otherwise the xxo_ columns keep their
                    ' loaded values.
                    If dttCodiva.Rows.Count > 0 Then
                        dttEc.Rows(i).Item("xxo_gruppo") = dttCodiva.Rows(0).Item("ar_gruppo")
                        dttEc.Rows(i).Item("xxo_sotgru") = dttCodiva.Rows(0).Item("ar_sotgru")
                        dttEc.Rows(i).Item("xxo_art62") = dttCodiva.Rows(0).Item(strColonnaArt62)
                    End If

                    ' recupero dell'informazione per eventuali giftcard
                    ApriVerificaGiftCard(dttEc.Rows(i))

                Next

                ' strTipo comes from the loader. For "D", a positive tm_progchiu means the
                ' document is part of a cash closure, and strBloccoDocumentiInChiusura picks the
                ' reaction: "I" shows only a message, "S" also sets bBloccoDocumentoInChiusura,
                ' and "N" does nothing.
                Select Case strTipo
                    Case "D"
                        If NTSCInt(dttEtc.Rows(0).Item("tm_progchiu")) > 0 Then
                            Select Case strBloccoDocumentiInChiusura
                                Case "I"
                                    oCldGsre.GetInfoChiusura(strDittaCorrente, NTSCInt(dttEtc.Rows(0).Item("tm_progchiu")), dtt)
                                    ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 129811370569340280, _
                                                                    "Attenzione! Il documento risulta incluso nella chiusura di cassa del |" & _
                                                                    NTSCDate(dtt.Rows(0).Item("cc_dachiu")) & " " & NTSCDec(dtt.Rows(0).Item("cc_orachiu")) & "| eseguita da |" & _
                                                                    NTSCStr(dtt.Rows(0).Item("cc_opnome")) & "|.")))
                                Case "S"
                                    oCldGsre.GetInfoChiusura(strDittaCorrente, NTSCInt(dttEtc.Rows(0).Item("tm_progchiu")), dtt)
                                    ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 129811370579651460, _
                                                                    "Attenzione! Il documento risulta incluso nella chiusura di cassa del |" & _
                                                                    NTSCDate(dtt.Rows(0).Item("cc_dachiu")) & " " & NTSCDec(dtt.Rows(0).Item("cc_orachiu")) & "| eseguita da |" & _
                                                                    NTSCStr(dtt.Rows(0).Item("cc_opnome")) & "|." & vbCrLf & _
                                                                    "Non sarà possibile modificare o cancellare il documento.")))
                                    bBloccoDocumentoInChiusura = True
                                Case "N"
                            End Select
                        End If
                    Case "C"
                        ' Imposta orario di inizio
                        ds.Tables("TESTA").Rows(0).Item("et_dtiniz") = Now.ToShortDateString()
                        ds.Tables("TESTA").Rows(0).Item("et_oriniz") = NTSCDec(Now.Hour & "," & strSuffisso00(Now.Minute))
                End Select

                ' Promotions are loaded before they are calculated; CalcolaPromozioni works on
                ' what CaricaPromozioni has set up.
                CaricaPromozioni()
                CalcolaPromozioni()

                ThrowRemoteEvent(New NTSEventArgs("CSCORPORO", ""))
            End If
            ' A comanda is always editable. For other types, if RetailDocAbilitatiMod exists,
            ' editing is allowed only when one of its rows equals et_tipork. For example, rows "A"
            ' and "B" with type "S" leave bNoModifica True. Without the setting, editing is
            ' allowed.
            If strTipo = "C" Then
                bNoModifica = False
            Else
                bNoModifica = False
                If LeggiPers("RetailDocAbilitatiMod", dtt) Then
                    bNoModifica = True
                    For j = 0 To dtt.Rows.Count - 1
                        If NTSCStr(dtt.Rows(j).Item("val")) = NTSCStr(dttEt.Rows(0).Item("et_tipork")) Then
                            bNoModifica = False
                        End If
                    Next
                End If

            End If
            ' When RetailCambioUtenteObbligo is set to true, the current operator is cleared on
            ' each opening.
            If LeggiPers("RetailCambioUtenteObbligo", dtt) Then
                If dtt.Rows(0).Item("val") Then
                    strOperatore = ""
                End If
            End If

            ' The unbound columns are added after every loader step, so they exist on the tables
            ' as finally loaded.
            AggiungiColonneUnbound(ds)

            Return True


        Catch ex As Exception
            ' Depending on GestErrorCallThrow, the error is either rethrown as NTSException or
            ' sent as a remote event. In the second case, Exit Function returns the default False,
            ' which tells the caller the document was not opened.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Exit Function
        Finally
            ' These are reset even when loading fails, so the change events on net and gross
            ' prices, and later edits, are no longer treated as part of the load.
            bCaricamentoDocumento = False
            bInApertura = False
        End Try
    End Function

    '-------------------------------------------------------------------------------------------------------------------------------
    'ApriComanda
    'apre la comanda
    '
    Public Overridable Function ApriComanda(ByVal lNum As Integer, _
                                            ByRef ds As DataSet) As Boolean

        Try
            ' A comanda is located by number alone; year and series play no part.
            oCldGsre.ApriComanda(strDittaCorrente, lNum, ds)

            ImpostaDataset(ds, "C")

            ' strTipo "C" set here selects the comanda branches in ApriDocu, such as the
            ' start-time stamp and the unconditional edit permission.
            bNew = False
            strTipo = "C"

            AggiungiColonneUnbound(ds)
            Return True

        Catch ex As Exception
            ' Errors are handled the same way as in ApriDocu, and Exit Function returns False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Exit Function
        End Try

    End Function

    '-----------------------------------------------------------------------------------------------------------
    'ApriPraticaDiReso
    '
    Public Overridable Sub ApriPraticaDiReso(ByVal strTipoRk As String,
                                             ByVal lAnno As Integer,
                                             ByVal strSerie As String,
                                             ByVal lNum As Integer,
                                             ByVal ds As DataSet)
        Try
            ' A copy of the table is added under the name REPRATRESI and the original is disposed.
            ' DataTableCollection.Add rejects a second table with the same name, so calling this
            ' twice on one DataSet fails and is handled by the Catch block.
            Dim dtt As DataTable = oCldGsre.ApriPraticaDiReso(strDittaCorrente, strTipoRk, lAnno, strSerie, lNum)
            dtt.TableName = "REPRATRESI"
            ds.Tables.Add(dtt.Copy())
            dtt.Dispose()
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub


    '-----------------------------------------------------------------------------------------------------------
    'ElaboraDettaglioTaglie
    'elabora i righi dettaglio per taglie presenti sulla tabella ECTC, impostando taglia e quantità per ogni taglia con quantità diversa da 0
    '
    Public Overridable Sub ElaboraDettaglioTaglie(ByVal dttECTC As DataTable, _
                                                  ByVal ds As DataSet)
        Try
            ' A null table is skipped. Each ECTC row is matched to the CORPO row with the same
            ' ec_riga, and that match must exist because selRows(0) is read directly.
            If Not dttECTC Is Nothing Then
                For Each dtrECTC As DataRow In dttECTC.Rows
                    Dim row As DataRow

                    row = dtrECTC

                    Dim selRows() As DataRow
                    selRows = ds.Tables("CORPO").Select("ec_riga = " & NTSCInt(row.Item("ec_riga")))

                    ' determino la descrizione della tipologia della griglia della taglia
                    Dim dttTgl As New DataTable
                    ' The size grid named by the row's ec_tcindtagl is looked up in TABTAGL. Its
                    ' tb_destNN columns give the labels for the quantity columns with the same
                    ' suffix.
                    oCldGsre.ValCodiceDb(NTSCStr(selRows(0).Item("ec_tcindtagl")), strDittaCorrente, "TABTAGL", "N", "", dttTgl, "", "", "")

                    ' creazione delle righe dettaglio
                    For i As Integer = 1 To 24
                        ' Only quantity columns 1 to 24 with a non-zero value write their size
                        ' label and quantity onto the matched body row.
                        If NTSCDec(dtrECTC.Item("ec_quant" & strSuffisso00(i))) <> 0 Then
                            selRows(0).Item("ec_tctaglia") = dttTgl.Rows(0).Item("tb_dest" & strSuffisso00(i))
                            selRows(0).Item("ec_quant") = dtrECTC.Item("ec_quant" & strSuffisso00(i))
                        End If
                    Next

                    row = Nothing
                Next
            End If

        Catch ex As Exception
            ' Errors are handled the same way as in the other methods; in the event case the loop
            ' stops at the failing row.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub


End Class
