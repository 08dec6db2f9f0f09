' Validates a document's header and imports selected advance-payment documents as negative rows of
' the current document. OkTestata checks the single header row in dttEt against the bolla/fattura
' type read from TABTPBF and, for most document types, against the warehouse causal cached in
' dttTabucamTesta. ImportaAcconti walks the caller's selection table and works out how much of
' each advance to use. It appends one "D" article row per advance to dttEc and saves each row
' through RecordSalva, with CalcolaTotali keeping header totals current. Both methods report rule
' failures through ThrowRemoteEvent and return False, and hand unexpected exceptions to GestError.
Partial Public Class CLEREGSRE
    Inherits CLERECORE

    ''' <summary>
    ''' Rules are checked in sequence and the first failing one raises its message and stops with
    ''' False. Only the scorpo/exemption clash is corrected in place rather than rejected.
    ''' </summary>
    Public Overridable Function OkTestata() As Boolean
        Dim dttTest As New DataTable

        Try
            ' Conto, warehouse and bolla/fattura type are always required, but the causal may be
            ' zero when et_tipork is "R" or "Q".
            If NTSCInt(dttEt.Rows(0).Item("et_conto")) = 0 OrElse NTSCInt(dttEt.Rows(0).Item("et_magaz")) = 0 OrElse NTSCInt(dttEt.Rows(0).Item("et_tipobf")) = 0 _
            OrElse (NTSCInt(dttEt.Rows(0).Item("et_causale")) = 0 AndAlso NTSCStr(dttEt.Rows(0).Item("et_tipork")) <> "R" AndAlso NTSCStr(dttEt.Rows(0).Item("et_tipork")) <> "Q") Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222117187500, "Impostare prima il conto cliente/fornitore, il tipo Bolla/fattura, il codice magazzino e la causale di magazzino")))
                Return False
            End If
            ' Only for new documents or when strTipo is "C": an exempt document loses its
            ' VAT-included flag with a warning and validation continues.
            If (bNew Or strTipo = "C") And Not NTSCInt(dttEt.Rows(0).Item("et_codese")) = 0 And dttEt.Rows(0).Item("et_scorpo").ToString = "S" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128523167576927500, "Un documento in esenzione non può essere di tipo IVA inclusa (scorporo). Il flag 'scorporo' verrà deselezionato.")))
                dttEt.Rows(0).Item("et_scorpo") = "N"
            End If
            ' The causal is only checked for document types other than "R" and "Q", which the
            ' first check also lets through without one.
            If Not (NTSCStr(dttEt.Rows(0).Item("et_tipork")) = "R" OrElse NTSCStr(dttEt.Rows(0).Item("et_tipork")) = "Q") Then
                ' The causal row is read from TABCAUM only when dttTabucamTesta holds no rows, so
                ' an already loaded causal is reused.
                If dttTabucamTesta.Rows.Count = 0 Then oCldGsre.ValCodiceDb(NTSCStr(dttEt.Rows(0).Item("et_causale")), strDittaCorrente, "TABCAUM", "N", "", dttTabucamTesta, "", "", "")
                ' A causal with a nonzero tb_causec moves two warehouses, so the secondary
                ' warehouse et_magaz2 must be set.
                If Not NTSCInt(dttTabucamTesta.Rows(0).Item("tb_causec")) = 0 And NTSCInt(dttEt.Rows(0).Item("et_magaz2")) = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666580305468750, "Il magazzino secondario è obbligatorio quando è stata selezionata una causale che movimenta 2 magazzini.")))
                    Return False
                End If
            End If
            ' dttTest receives the bolla/fattura type row and is reused by every later check, then
            ' emptied in Finally.
            oCldGsre.ValCodiceDb(NTSCStr(dttEt.Rows(0).Item("et_tipobf")), strDittaCorrente, "TABTPBF", "N", "", dttTest, "", "", "")
            If dttTest.Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666588735937500, "Il codice Tipo Bolla/Fattura inserito non è valido.")))
                Return False
            End If

            'aggiunto controllo su flag tb_flacconto
            If dttTest.Rows(0).Item("tb_flacconto").ToString = "S" Then
                ' With tb_flacconto "S" the type issues an advance, so only document types "A" and
                ' "F" are accepted.
                If dttEt.Rows(0).Item("et_tipork").ToString <> "A" And dttEt.Rows(0).Item("et_tipork").ToString <> "F" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666589346250000, "Solo documenti 'Fatture immed. emesse', 'Ricevute fisc. emesse', 'Fatt. ric. fisc. emesse' e 'Fatture immed. ricevute' possono utilizzare un Tipo bolla/fattura di acconto.")))
                    Return False
                End If
            End If

            If dttTest.Rows(0).Item("tb_flacconto").ToString = "E" Then
                ' With tb_flacconto "E" the type settles an advance, which widens the accepted
                ' types to "A", "B" and "F".
                If dttEt.Rows(0).Item("et_tipork").ToString <> "A" And dttEt.Rows(0).Item("et_tipork").ToString <> "B" And dttEt.Rows(0).Item("et_tipork").ToString <> "F" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666589940156250, "Solo documenti 'Fatture immed. emesse', 'D.D.T. emessi', 'Ricevute fisc. emesse', 'Fatt. ric. fisc. emesse', 'Fatture immed. ricevute', 'D.D.T. ricevuti' e 'Note di prelievo' possono utilizzare un Tipo bolla/fattura che evade un documento di acconto.")))
                    Return False
                End If
            End If

            'Controllo che non si registri un documento di acconto, o che evade un acconto, su un cliente privato generico
            If (dttTest.Rows(0).Item("tb_flacconto").ToString = "S" Or dttTest.Rows(0).Item("tb_flacconto").ToString = "E") And lConclpriv = NTSCInt(dttEt.Rows(0).Item("et_conto")) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128734886597361839, "Non è possibile emettere documenti di acconto, o che evadono acconti, a clienti privati generici ")))
                Return False
            End If

            If (dttTest.Rows(0).Item("tb_flresocl").ToString = "S" Or dttTest.Rows(0).Item("tb_flresocl").ToString = "F") And lConclpriv = NTSCInt(dttEt.Rows(0).Item("et_conto")) Then
                'Anomalia 8679 
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666590868906250, "Non è possibile emettere documenti il cui Tipo bolla/fattura ha indicato 'Segue fattura' o 'Segue fattura ric. fiscale', a clienti privati generici ")))
                Return False
            End If


            ' With tb_flresocl "F" only types "B" and "F" are allowed. The earlier check already
            ' blocks both "S" and "F" for the lConclpriv account.
            If dttTest.Rows(0).Item("tb_flresocl").ToString = "F" Then
                If dttEt.Rows(0).Item("et_tipork").ToString <> "B" And dttEt.Rows(0).Item("et_tipork").ToString <> "F" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666591854531250, "Solo documenti 'D.D.T. emessi' e 'Ricevute fiscali' possono utilizzare un Tipo bolla/fattura con indicato 'Segue fatt. ric. fiscale'.")))
                    Return False
                End If
            End If

            ' Uses the same condition as the earlier correction but with et_codese > 0, and
            ' rejects instead of correcting.
            If NTSCInt(dttEt.Rows(0).Item("et_codese")) > 0 And dttEt.Rows(0).Item("et_scorpo").ToString = "S" And (bNew Or strTipo = "C") Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666597868125000, "Un documento in esenzione non può essere di tipo IVA inclusa (scorporo).")))
                Return False
            End If

            Return True

        Catch ex As Exception
            ' GestErrorCallThrow chooses between rethrowing as NTSException and raising the
            ' message as an event. In the event path the function ends without Return and so
            ' yields False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        Finally
            dttTest.Clear()
        End Try

    End Function

    ''' <summary>
    ''' dttAcconti is emptied in Finally, so the caller's selection is gone after the call whether
    ''' the import succeeds or not.
    ''' </summary>
    Public Overridable Function ImportaAcconti(ByRef dttAcconti As DataTable) As Boolean
        Dim strMsg As String
        Dim strDescr As String = ""
        Dim strCrif As String = ""
        Dim lPos As Integer
        Dim dPrezzoUnitarioImp, dPrezzoUnitarioRich, dPrezzoUnitarioScont As Decimal
        Dim dAccResiduo As Decimal
        Dim dIva As Decimal
        Dim dtDataDocAcc As DateTime
        Dim dttTestAcc As New DataTable
        Dim dAccResiduoPagato As Decimal
        Dim dIvaContanti As Decimal
        Dim dProvvRif As Decimal
        Dim dProvvRif2 As Decimal
        Dim oEvent As NTSEventArgs
        Dim oDtrAggRiga As DataRow
        Dim oDtRigaAcconti As DataRow
        Dim strCodSerieAcconto As String
        Dim lNumDocAcconto As Integer
        Dim bRigaAggiunta As Boolean

        dPrezzoUnitarioImp = 0
        dIva = 0

        bRigaAggiunta = False
        Try
            ' Each selected row is processed and saved in turn. A failure returns False but leaves
            ' rows saved by earlier iterations in dttEc.
            For i = 0 To dttAcconti.Rows.Count - 1
                oDtRigaAcconti = dttAcconti.Rows(i)
                ' Only an explicit "N" skips a row; any other value, empty included, is imported.
                If NTSCStr(oDtRigaAcconti.Item("xxa_seleziona")) = "N" Then Continue For
                strCodSerieAcconto = oDtRigaAcconti.Item("tm_serie").ToString
                lNumDocAcconto = NTSCInt(oDtRigaAcconti.Item("tm_numdoc"))
                dtDataDocAcc = NTSCDate(oDtRigaAcconti.Item("tm_datdoc"))
                strDescr = ""
                strCrif = ""
                ' The description and the extra reference text may come back filled from the
                ' stored options for this advance. Both are reset first so a previous row's text
                ' cannot carry over.
                LeggiOpzioneRifAcc(strCodSerieAcconto, lNumDocAcconto, dtDataDocAcc, nTabling, strDescr, strCrif)
                ' Without a reference text for the customer's language the description is built here.
                If strDescr = "" Then
                Select Case (NTSCStr(oDtRigaAcconti.Item("tm_tipork")))
                    Case "A"
                        strDescr = oApp.Tr(Me, 129749763684500686, "Fattura")
                    Case "F"
                        strDescr = oApp.Tr(Me, 129749763819058318, "Ric. fisc.")
                    Case "S"
                        strDescr = oApp.Tr(Me, 129749763828714074, "Fat/Ric.fisc.")
                End Select
                If strCodSerieAcconto.Trim = "" Then
                    ' The values between bars are passed inside the translated text. A series,
                    ' when present, is appended to the number as "number/series".
                    strDescr = oApp.Tr(Me, 129749764849888140, "Rif. |" & strDescr & "| acc. |" & lNumDocAcconto & "| del |" & dtDataDocAcc.ToShortDateString & "|")
                Else
                    strDescr = oApp.Tr(Me, 129749764249673888, "Rif. |" & strDescr & "| acc. |" & lNumDocAcconto & "/" & strCodSerieAcconto & "| del |" & dtDataDocAcc.ToShortDateString & "|")
                End If
                ' Texts longer than 40 characters are cut at the first " del " and end with " del
                ' ", while the date moves to strCrif, which later fills ec_desint.
                If Len(strDescr) > 40 Then
                    lPos = InStr(1, strDescr, " del ")
                    strDescr = (Mid(strDescr, 1, lPos)) & " del "
                    strCrif = NTSCStr(dtDataDocAcc)
                Else
                    strCrif = ""
                End If
                End If
                ' For a VAT-included document whose advance has a zero total to settle, the whole
                ' gross document total is used. It is passed with the first VAT code to
                ' oCldCore.Scorporo along with dPrezzoUnitarioImp, which later lines use as the
                ' net price.
                If NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "S" And NTSCDec(oDtRigaAcconti.Item("tm_totacceva")) = 0 Then
                    'Se devo scorporare e l'imponibile è 0 (caso documento misto con articolo D senza iva aggiuntiva) riscorporo l'iva su tutto
                    dAccResiduo = NTSCDec(oDtRigaAcconti.Item("tm_totdoc"))
                    oCldCore.Scorporo(dAccResiduo, NTSCInt(oDtRigaAcconti.Item("tm_codiva_1")), dPrezzoUnitarioImp, 0, oCldCore.TrovaNdecSuPrzUn(0))
                Else
                    ' Otherwise the net residue is taken as is and the gross is net plus
                    ' CalcolaIva. For example, a net of 100 with a VAT amount of 22 gives
                    ' dAccResiduo 122.
                    dPrezzoUnitarioImp = NTSCDec(oDtRigaAcconti.Item("xxa_accresiduo"))
                    dAccResiduo = dPrezzoUnitarioImp + oCldGsre.CalcolaIva(dPrezzoUnitarioImp, NTSCInt(oDtRigaAcconti.Item("tm_codiva_1")), 2)
                End If
                ' The ec_ac* fields written below hold the advance's type, year, series and
                ' number. A match on all four means this advance already has a row, which blocks
                ' importing it twice.
                If dttEc.Select("ec_actipo = " & CStrSQL(oDtRigaAcconti.Item("tm_tipork")) & " AND ec_acanno = " & oDtRigaAcconti.Item("tm_anno").ToString & " AND ec_acserie = " & CStrSQL(oDtRigaAcconti.Item("tm_serie")) & " AND ec_acnum = " & oDtRigaAcconti.Item("tm_numdoc").ToString).Length > 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128704591964531250, "Documento di acconto già inserito.")))
                    Return False
                End If

                oDtRigaAcconti = Nothing

                ' Every imported row uses article code "D", so it must exist before any row is
                ' built.
                If Not ValidaCodiceArticolo("D", "", Nothing) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128734887811563839, "Attenzione! non è codificato l'articolo 'D' utilizzato per i riferimenti ai documenti di acconto.")))
                    Return False
                End If

                'Totalizza le spese e le righe del riepilogo
                CalcolaTotali()
                dAccResiduoPagato = NTSCDec(dttEt.Rows(0).Item("et_pagato"))
                ' With a payment whose tb_tipincecr is "Z", the paid amount is ignored in the
                ' remaining amount.
                If Not dttPaga1 Is Nothing AndAlso dttPaga1.Rows.Count > 0 AndAlso NTSCStr(dttPaga1.Rows(0).Item("tb_tipincecr")) = "Z" Then
                    dAccResiduoPagato = 0
                End If


                ' The remaining amount is total minus paid, abbuono and et_totomag. For example,
                ' 500 - 100 - 0 - 0 = 400.
                dIvaContanti = NTSCDec(dttEt.Rows(0).Item("et_totdoc")) - dAccResiduoPagato - NTSCDec(dttEt.Rows(0).Item("et_abbuono")) - NTSCDec(dttEt.Rows(0).Item("et_totomag"))

                strMsg = oApp.Tr(Me, 128704595122656250, "Considerare, del documento di acconto selezionato, solo la parte occorrente per chiudere questo documento?")
                ' The user is asked only when the remaining amount is nonzero and below the
                ' advance's gross residue. With 400 against 1220 and a YES answer, 400 is used and
                ' its net recomputed from the advance's VAT code.
                If dIvaContanti <> 0 Then
                    If dIvaContanti < dAccResiduo Then
                        oEvent = New NTSEventArgs("MSG_YESNO", strMsg)
                        ThrowRemoteEvent(oEvent)
                        If oEvent.RetValue = "YES" Then
                            dAccResiduo = dIvaContanti
                            dPrezzoUnitarioImp = ScorporaIva(dAccResiduo, NTSCInt(dttAcconti.Rows(i).Item("tm_codiva_1")), dIva)
                        End If
                    End If
                End If
                ' Only VAT-included documents use the gross price, placed in ec_preziva; others
                ' put the net into ec_prezzo, and both are negated below so the row deducts the
                ' advance.
                If dttEt.Rows(0).Item("et_scorpo").ToString = "S" Then
                    dPrezzoUnitarioRich = dAccResiduo
                    dPrezzoUnitarioScont = dPrezzoUnitarioImp
                Else
                    dPrezzoUnitarioRich = 0
                    dPrezzoUnitarioScont = dPrezzoUnitarioImp
                End If

                With dttAcconti.Rows(i)
                    ' dttTestAcc is filled from the advance's first row and supplies the
                    ' contropartita, commissions and analytic codes copied below. A False result
                    ' ends the import with no message raised here.
                    If Not oCldGsre.GetContropAccontiPrimaRiga(strDittaCorrente, .Item("tm_tipork").ToString, NTSCInt(.Item("tm_anno")), .Item("tm_serie").ToString, NTSCInt(.Item("tm_numdoc")), dttTestAcc) Then
                        Return False
                    End If
                End With

                If dttTestAcc.Rows.Count = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128704602605624722, "Il documento d'acconto selezionato è stato eliminato. Impossibile continuare.")))
                    Return False
                End If
                dProvvRif = 0
                dProvvRif2 = 0

                ' Commissions are carried over only when the advance row has mm_flstat "N" and
                ' bStornaProvvAcconti is set. Each agent's amount is copied only if that agent is
                ' the same on both documents, otherwise it stays 0.
                If dttTestAcc.Rows(0).Item("mm_flstat").ToString = "N" And bStornaProvvAcconti Then

                    If NTSCInt(dttTestAcc.Rows(0).Item("tm_codagen")) = NTSCInt(dttEt.Rows(0).Item("et_codagen")) Then
                        dProvvRif = NTSCDec(dttTestAcc.Rows(0).Item("mm_provv"))
                    End If

                    If NTSCInt(dttTestAcc.Rows(0).Item("tm_codagen2")) = NTSCInt(dttEt.Rows(0).Item("et_codagen2")) Then
                        dProvvRif2 = NTSCDec(dttTestAcc.Rows(0).Item("mm_provv2"))
                    End If
                End If

                ' bRigaAggiunta marks a row added but not yet saved, so the Catch block can remove
                ' it.
                dttEc.Rows.Add(dttEc.NewRow)
                bRigaAggiunta = True

                oDtrAggRiga = dttEc.Rows(dttEc.Rows.Count - 1)
                oDtrAggRiga.Item("codditt") = "."
                oDtrAggRiga.Item("codditt") = strDittaCorrente
                oDtrAggRiga.Item("ec_codart") = "D"
                oDtrAggRiga.Item("ec_descr") = strDescr
                oDtrAggRiga.Item("ec_desint") = strCrif
                oDtrAggRiga.Item("ec_colli") = 1
                oDtrAggRiga.Item("ec_quant") = 1
                oDtrAggRiga.Item("ec_codiva") = dttAcconti.Rows(i).Item("tm_codiva_1")
                If NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "S" Then
                    oDtrAggRiga.Item("ec_preziva") = dPrezzoUnitarioRich * (-1)
                Else
                    oDtrAggRiga.Item("ec_prezzo") = dPrezzoUnitarioScont * (-1)
                End If
                oDtrAggRiga.Item("ec_scont1") = 0
                oDtrAggRiga.Item("ec_scont2") = 0
                oDtrAggRiga.Item("ec_scont3") = 0
                oDtrAggRiga.Item("ec_scont4") = 0
                oDtrAggRiga.Item("ec_scont5") = 0
                oDtrAggRiga.Item("ec_scont6") = 0
                oDtrAggRiga.Item("ec_scontp") = 0
                oDtrAggRiga.Item("ec_scontv") = 0
                oDtrAggRiga.Item("ec_controp") = dttTestAcc.Rows(0).Item("mm_controp")
                oDtrAggRiga.Item("ec_provv") = dProvvRif
                oDtrAggRiga.Item("ec_provv2") = dProvvRif2
                oDtrAggRiga.Item("ec_codcfam") = dttTestAcc.Rows(0).Item("mm_codcfam")
                oDtrAggRiga.Item("ec_commeca") = dttTestAcc.Rows(0).Item("mm_commeca")
                oDtrAggRiga.Item("ec_subcommeca") = dttTestAcc.Rows(0).Item("mm_subcommeca")
                oDtrAggRiga.Item("ec_codcena") = dttTestAcc.Rows(0).Item("mm_codcena")
                ' These four fields are the key that the duplicate check above searches for.
                oDtrAggRiga.Item("ec_actipo") = dttAcconti.Rows(i).Item("tm_tipork")
                oDtrAggRiga.Item("ec_acanno") = dttAcconti.Rows(i).Item("tm_anno")
                oDtrAggRiga.Item("ec_acserie") = dttAcconti.Rows(i).Item("tm_serie")
                oDtrAggRiga.Item("ec_acnum") = dttAcconti.Rows(i).Item("tm_numdoc")
                oDtrAggRiga = Nothing

                ' The row is saved by its index as the last row of dttEc. If saving fails, the row
                ' is deleted so no unsaved row remains.
                If Not RecordSalva(dttEc.Rows.Count - 1, False, Nothing) Then
                    dttEc.Rows(dttEc.Rows.Count - 1).Delete()
                    Return False
                End If
                ' Cleared once saved, so a later exception does not delete an already saved row.
                bRigaAggiunta = False
            Next
            ' Totals are recalculated so the header includes the negative rows just added.
            CalcolaTotali()

            Return True

        Catch ex As Exception
            ' Only the row added in the failing iteration is removed; rows saved earlier stay.
            If bRigaAggiunta Then dttEc.Rows(dttEc.Rows.Count - 1).Delete()
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            dttAcconti.Clear()
            dttTestAcc.Clear()
        End Try
    End Function

End Class
