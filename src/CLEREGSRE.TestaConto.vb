' Handles edits to the head row of a retail document, called "TESTA". BeforeColUpdate_TESTA is the
' single entry point for column changes: it filters out unchanged values, runs CheckCellaShort,
' and then uses reflection to call the column-specific handler. Choosing a customer runs
' BeforeColUpdate_TESTA_et_conto, which checks the code and then hands off to
' BeforeColUpdate_TESTA_et_contoSTD to copy the customer's defaults onto the row. Both methods
' share class state such as dttClie, bNew, strTipo and the promotion fields.
' ImpostaDescrizioneScontrinoStampato fills the printed-receipt caption from dttEtc for a DataSet
' that has a TESTA table.
Imports SytaVan.CLN__STD
Imports SytaVan.CLDPRSGEN
Imports SytaVan.CLN__CL
Imports SytaVan.CLN__FNC
Imports SytaVan.CLDADOC

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    Public Overridable Sub ImpostaDescrizioneScontrinoStampato(ByRef ds As DataSet)
        Try
            Dim drRow As DataRow
            ' When strTipo is "O", the method leaves xx_scostp exactly as it was.
            If strTipo = "O" Then Exit Sub
            drRow = dttEtc.Rows(0)
            ' A receipt number of zero or less counts as not printed, so the caption is set to an
            ' empty string.
            If NTSCInt(drRow("tm_numsco")) > 0 Then
                ' tm_orasco stores the time as hours plus minutes/100, which is the same encoding
                ' written to et_orpromo below. Multiplying by 100 and applying the custom format
                ' "00:00" turns 10.30 into 1030 and then "10:30", and turns 9.05 into 905 and then
                ' "09:05".
                ds.Tables("TESTA").Rows(0).Item("xx_scostp") = _
                    oApp.Tr(Me, 130265578783423645, "Scontrino n°|" & NTSCInt(drRow("tm_numsco")) & _
                                    "| stampato il |" & NTSCDate(drRow("tm_datsco")).ToShortDateString & _
                                    "| alle |" & (NTSCDec(drRow("tm_orasco")) * 100).ToString("00:00") & "|")
            Else
                ds.Tables("TESTA").Rows(0).Item("xx_scostp") = ""
            End If
            drRow = Nothing
        Catch ex As Exception
            ' Every method here uses the same handling: GestErrorCallThrow decides whether the
            ' error text from GestError is rethrown as an NTSException or only raised as a remote
            ' event.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Sub

    Public Overridable Sub BeforeColUpdate_TESTA(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim strMsg As String = ""
        Try
            ' If the value is unchanged, the method only records the column name plus ";" in
            ' strPrevCelValue and stops. ET_CONTO always goes through, so selecting the same
            ' customer again still reapplies that customer's defaults.
            If Not (Not ValoriUguali(e.ProposedValue.ToString, e.Row.Item(e.Column.ColumnName).ToString) OrElse e.Column.ColumnName.ToUpper = "ET_CONTO") Then
                strPrevCelValue = e.Column.ColumnName.ToUpper() & ";"
                Exit Sub
            End If
            ' When CheckCellaShort fails, the throw is caught just below and then goes through the
            ' usual GestError handling.
            If Not CheckCellaShort(e, strMsg) Then Throw New NTSException(oApp.Tr(Me, 128740035534001000, strMsg))
            Dim strMet As String = "BeforeColUpdate_TESTA_" & e.Column.ColumnName.ToLower
            ' The handler is looked up by name. For example, column ET_CONTO gives
            ' "BeforeColUpdate_TESTA_et_conto". Because Me.GetType is used, overrides in derived
            ' classes are found too. If no public method has that name, nothing else happens, and
            ' any Boolean the handler returns is ignored.
            Dim methinfo As System.Reflection.MethodInfo = Me.GetType.GetMethod(strMet)
            If Not methinfo Is Nothing Then
                methinfo.Invoke(Me, New Object() {sender, e})
                Exit Sub
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub

    Public Overridable Function BeforeColUpdate_TESTA_et_tipork(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' On an existing document, the type can only be changed when strTipo is "C". Otherwise
            ' the current value is put back.
            If Not bNew And strTipo <> "C" Then
                e.ProposedValue = e.Row.Item("et_tipork") 'ripristino 
            End If

            ' Types "R" and "Q" are only accepted when bModOR is set.
            If Not bModOR And (NTSCStr(e.ProposedValue) = "R" Or NTSCStr(e.ProposedValue) = "Q") Then
                e.ProposedValue = e.Row.Item("et_tipork") 'ripristino 
            End If
            ' Moving into type N or Z raises BLOCCAPRO, and moving out of N or Z raises SBLOCCAPR.
            ' In both cases promotions are recalculated afterwards.
            If NTSCStr(e.ProposedValue) = "N" Or NTSCStr(e.ProposedValue) = "Z" Then
                ThrowRemoteEvent(New NTSEventArgs("BLOCCAPRO", ""))
                CalcolaPromozioni()
            ElseIf NTSCStr(e.Row.Item("et_tipork")) = "N" Or NTSCStr(e.Row.Item("et_tipork")) = "Z" Then
                ThrowRemoteEvent(New NTSEventArgs("SBLOCCAPR", ""))
                CalcolaPromozioni()
            End If
            If bNonConsiderareSpeincSuDDTEmessi Then
                ' Switching to "B" sets et_speinc to zero. Leaving "B" reloads tb_speinca from
                ' TABPAGA for the current et_codpaga, and if no row is found the current value is
                ' kept.
                If NTSCStr(e.ProposedValue) = "B" AndAlso NTSCStr(e.Row.Item("et_tipork")) <> "B" Then
                    e.Row.Item("et_speinc") = 0 'delle spese 
                ElseIf NTSCStr(e.ProposedValue) <> "B" AndAlso NTSCStr(e.Row.Item("et_tipork")) = "B" Then
                    Dim dttResultCod As DataTable = New DataTable
                    oCldGsre.ValCodiceDb(NTSCStr(e.Row.Item("et_codpaga")), strDittaCorrente, "TABPAGA", "N", "", dttResultCod)
                    If dttResultCod.Rows.Count > 0 Then
                        e.Row.Item("et_speinc") = NTSCDec(dttResultCod.Rows(0).Item("tb_speinca"))
                    End If
                End If
            End If

            ' If an error is handled without being rethrown, the function falls through and
            ' returns the default False.
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Function

    Public Overridable Sub BeforeColUpdate_TESTA_et_conto(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dttClieLoc As DataTable = New DataTable
        Dim dttClieOld As DataTable
        Try
            ' Each check below works the same way on failure: it shows a message, puts the old
            ' et_conto back into ProposedValue, and exits. The account must exist in ANAGRA, have
            ' an_tipo "C" and pass PermessiMastroGPV.
            If Not oCldGsre.ValCodiceDb(NTSCStr(e.ProposedValue), strDittaCorrente, "ANAGRA", "N", "", dttClieLoc) Then ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129400086848543667, "Cliente non valido"))) : e.ProposedValue = e.Row.Item("et_conto") : Exit Sub
            If dttClieLoc.Rows.Count = 0 Then ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129554674612343750, "Cliente inesistente"))) : e.ProposedValue = e.Row.Item("et_conto") : Exit Sub
            If NTSCStr(dttClieLoc.Rows(0).Item("an_tipo")) <> "C" Then ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129400088265238466, "Cliente non valido"))) : e.ProposedValue = e.Row.Item("et_conto") : Exit Sub
            If Not PermessiMastroGPV(NTSCInt(e.ProposedValue)) Then ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129695532242982086, "Non è possibile usare il cliente selezionato"))) : e.ProposedValue = e.Row.Item("et_conto") : Exit Sub
            ' dttClie is replaced before the STD call because that method reads the customer from
            ' dttClie. The old table is kept so it can be restored if the call returns False.
            dttClieOld = dttClie
            dttClie = dttClieLoc
            If Not BeforeColUpdate_TESTA_et_contoSTD(sender, e) Then e.ProposedValue = e.Row.Item("et_conto") : dttClie = dttClieOld : Exit Sub
            'ricalcolo promozioni. 
            lTessera = lTesseraTmp 'se c'è qualcosa ri-metto la tessera reale del cliente letto. 
            lTesseraTmp = 0
            ' bNoCaricaPromo is True only while the promotion date and time are written.
            bNoCaricaPromo = True
            dttEt.Rows(0).Item("et_datpromo") = Now.ToShortDateString
            ' The time is stored as hours plus minutes/100, so 14:35 is stored as 14.35.
            dttEt.Rows(0).Item("et_orpromo") = Now.Hour + Now.Minute / 100
            bNoCaricaPromo = False
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub



    Public Overridable Function BeforeColUpdate_TESTA_et_contoSTD(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim bBloccoFido As Boolean = False
        Try
            Dim bIsBlocDefFisso As Boolean
            Dim bIsBlocAltro As Boolean
            Dim dttAppo As DataTable = New DataTable
            Dim dttCiva As DataTable = New DataTable
            If Not dttClie Is Nothing Then
                If dttClie.Rows.Count > 0 Then
                    ' For blocco "B", the personal setting RetailBloccoFisso decides what happens.
                    ' If it is True, the user is warned and the change goes ahead. Otherwise
                    ' lClienteGenerico is proposed and the method returns False, after which
                    ' BeforeColUpdate_TESTA_et_conto replaces ProposedValue with the old et_conto.
                    If dttClie.Rows(0).Item("an_blocco").ToString = "B" Then 'cliente bloccato con blocco fisso
                        bIsBlocDefFisso = False
                        If LeggiPers("RetailBloccoFisso", dttAppo) Then
                            bIsBlocDefFisso = CBool(dttAppo.Rows(0).Item("val"))
                        End If
                        If bIsBlocDefFisso = True Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129434491925351562, "Attenzione! Cliente con blocco fisso indicato in anagrafica. Si procede comunque.")))
                        Else
                            e.ProposedValue = lClienteGenerico
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129434491939755859, "Attenzione! Cliente con blocco fisso: l'inserimento del documento è consentito solo se il cliente verrà sbloccato nell'anagrafica.")))
                            Return False
                        End If
                    End If
                    ' Blocks other than "B" and "N" only produce a warning when RetailAltriBlocchi
                    ' is True. If it is not, the change goes ahead with no message.
                    If dttClie.Rows(0).Item("an_blocco").ToString <> "B" And dttClie.Rows(0).Item("an_blocco").ToString <> "N" Then 'cliente bloccato con altro blocco
                        bIsBlocAltro = False
                        If LeggiPers("RetailAltriBlocchi", dttAppo) Then
                            bIsBlocAltro = CBool(dttAppo.Rows(0).Item("val"))
                        End If
                        If bIsBlocAltro Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128661969717812500, "Attenzione! Cliente con blocco " & DescrBlocco(dttClie.Rows(0).Item("an_blocco").ToString) & " indicato in anagrafica. Si procede comunque.")))
                        End If
                    End If
                    ' The credit check runs only for a new document or when strTipo is "C", only
                    ' when strContrFidoInsolin is "S", and only for a non-zero account.
                    ' bEraBloccato records the result.
                    bEraBloccato = False
                    If bNew Or strTipo = "C" Then
                        If strContrFidoInsolin = "S" And NTSCInt(e.ProposedValue) <> 0 Then
                            CheckFidoInsol(False, NTSCInt(e.ProposedValue), dttEt, bBloccoFido) 'in inserimento controllo su cliente
                            If bBloccoFido Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128521107436726000, "Blocco cliente : Inserimento possibile ma conferma dell' impegno/documento impossibile, se  non verrà sbloccato nel frattempo !! ")))
                                bEraBloccato = True
                            End If
                        End If
                    End If
                    e.Row.Item("et_coddest") = 0
                    e.Row.Item("et_coddest2") = 0
                    nClscan = NTSCInt(dttClie.Rows(0).Item("an_clascon"))
                    nClpran = NTSCInt(dttClie.Rows(0).Item("an_claprov"))
                    nTabling = NTSCInt(dttClie.Rows(0).Item("an_codling"))
                    ' When SettaTipoBFFromContoETipoRk returns False, the code falls back to the
                    ' personal setting "RetailDefTipobf" plus the type. For example, type "B"
                    ' reads "RetailDefTipobfB". That value is applied only if it is non-zero and
                    ' differs from the current one, and bNoMsgTpbf is raised around the write.
                    If Not SettaTipoBFFromContoETipoRk(NTSCStr(e.Row.Item("et_tipork")), NTSCInt(e.ProposedValue)) Then
                        If LeggiPers("RetailDefTipobf" & NTSCStr(dttEt.Rows(0).Item("et_tipork")), dttAppo) Then
                            If NTSCInt(dttAppo.Rows(0).Item("val")) <> NTSCInt(dttEt.Rows(0).Item("et_tipobf")) _
                            And NTSCInt(dttAppo.Rows(0).Item("val")) <> 0 Then
                                bNoMsgTpbf = True
                                dttEt.Rows(0).Item("et_tipobf") = NTSCInt(dttAppo.Rows(0).Item("val"))
                                bNoMsgTpbf = False
                            End If
                        End If
                    End If
                    e.Row.Item("et_flspinc") = dttClie.Rows(0).Item("an_spinc")
                    e.Row.Item("et_flboll") = dttClie.Rows(0).Item("an_bolli")
                    e.Row.Item("et_codese") = dttClie.Rows(0).Item("an_codese")
                    e.Row.Item("et_porto") = dttClie.Rows(0).Item("an_porto")
                    e.Row.Item("et_abi") = dttClie.Rows(0).Item("an_abi")
                    e.Row.Item("et_cab") = dttClie.Rows(0).Item("an_cab")
                    e.Row.Item("et_banc1") = dttClie.Rows(0).Item("an_banc1")
                    e.Row.Item("et_banc2") = dttClie.Rows(0).Item("an_banc2")
                    e.Row.Item("et_codbanc") = dttClie.Rows(0).Item("an_codbanc")
                    ' The exemption check runs only when an exemption code, a declaration number
                    ' and a declaration expiry are all present. It warns when the CIVA rate is 0
                    ' and the expiry date is before et_datcom.
                    If NTSCInt(dttClie.Rows(0).Item("an_codese")) <> 0 And dttClie.Rows(0).Item("an_numdic").ToString <> "" And dttClie.Rows(0).Item("an_scaddic").ToString <> "" Then
                        dttCiva.Clear()
                        Dim strMsg As String = ""
                        oCldGsre.ValCodiceDb(dttClie.Rows(0).Item("an_codese").ToString, strDittaCorrente, "CIVA", "N", strMsg, dttCiva)
                        If dttCiva.Rows.Count > 0 Then
                            If NTSCDec(dttCiva.Rows(0).Item("tb_aliq")) = 0 And NTSCDate(dttClie.Rows(0).Item("an_scaddic")) < NTSCDate(dttEt.Rows(0).Item("et_datcom")) Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222102343750, "Attenzione! Sul cliente è ancora presente un codice di esenzione (|" & dttClie.Rows(0).Item("an_codese").ToString & "|), mentre la data scadenza della dichiarazione intenti (|" & dttClie.Rows(0).Item("an_scaddic").ToString & "|) è antecedente alla data del nuovo documento che si stà creando.")))
                            End If
                        End If
                        dttCiva.Clear()
                    End If
                    ' The payment code is first set to zero. When proposals are enabled, a code
                    ' tied to the customer and et_tipobf takes priority. For example, if that
                    ' lookup returns 0 and an_codpag is 5, the payment code becomes 5.
                    e.Row.Item("et_codpaga") = 0
                    If Not bNoPagamentiProposti Then
                        Dim lCliccod As Integer = oCleComm.LeggiCodpagaCltipb(strDittaCorrente, NTSCInt(e.ProposedValue), NTSCInt(e.Row.Item("et_tipobf")))
                        If lCliccod <> 0 Then
                            e.Row.Item("et_codpaga") = lCliccod 'è stato assegnato un codice pagamento al tipo bolla
                        ElseIf NTSCInt(dttClie.Rows(0).Item("an_codpag")) <> 0 Then
                            e.Row.Item("et_codpaga") = dttClie.Rows(0).Item("an_codpag").ToString
                        End If
                    End If
                    e.Row.Item("et_codagen") = dttClie.Rows(0).Item("an_agente")
                    e.Row.Item("et_codagen2") = dttClie.Rows(0).Item("an_agente2")
                    ' When the customer's an_acuradi is "X", the document's et_acuradi is left
                    ' unchanged.
                    If NTSCStr(dttClie.Rows(0).Item("an_acuradi")) <> "X" Then e.Row.Item("et_acuradi") = NTSCStr(dttClie.Rows(0).Item("an_acuradi"))
                    e.Row.Item("et_vettor") = dttClie.Rows(0).Item("an_vett")
                    e.Row.Item("et_vettor2") = dttClie.Rows(0).Item("an_vett2")
                End If
                e.Row.Item("et_contfatt") = NTSCInt(dttClie.Rows(0).Item("an_contfatt"))
            End If
            ' True is set only here, so any handled exception leaves the result False.
            BeforeColUpdate_TESTA_et_contoSTD = True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Function

End Class
