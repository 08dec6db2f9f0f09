' Checks and propagates edits to document header columns before a column change is committed: the
' document date, the two alternate destination codes, the bolla/fattura type and the payment code.
' Each handler gets the DataColumnChangeEventArgs and can cancel an edit by writing the row's
' current value back into e.ProposedValue. It writes derived columns on the same row or on the
' first row of dttEt, and sends messages to the caller through ThrowRemoteEvent. The handlers
' share class state such as strBloccoDataDocumenti, bBlocchiAcconto, bFatturaAcconto, bPaga1Riba
' and dttPaga1. Exceptions are either rethrown as NTSException or sent as a remote event,
' depending on GestErrorCallThrow.
Imports SytaVan.CLN__STD


Partial Public Class CLEREGSRE
   Inherits CLERECORE

   ''' <summary>
   ''' Returns False only when DatiUltimaApertura fails. A date refused by the block is reverted,
   ''' but the handler still returns True.
   ''' </summary>
   Overridable Function BeforeColUpdate_TESTA_et_datcom(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
      Dim dtrRows As DataTable
      Try
         ' "N" turns the check off, "S" forbids earlier dates outright, and any other value allows
         ' them after a password prompt.
         If strBloccoDataDocumenti <> "N" Then
            dtrRows = Nothing
            If Not DatiUltimaApertura(dtrRows) Then
               BeforeColUpdate_TESTA_et_datcom = False
               Exit Function
            End If
            ' Compares the date with mc_datmov in the first row from DatiUltimaApertura. For
            ' example, with mc_datmov 31/01 a proposed 15/01 is blocked, while 31/01 itself
            ' passes.
            If NTSCDate(e.ProposedValue) < NTSCDate(dtrRows.Rows(0).Item("mc_datmov")) Then
               If strBloccoDataDocumenti = "S" Then
                  ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130021066725683045, "Non è possibile indicare una data documento antecedente al |" & NTSCDate(dtrRows.Rows(0).Item("mc_datmov")) & "|")))
                  e.ProposedValue = e.Row("et_datcom")
                  BeforeColUpdate_TESTA_et_datcom = True
                  Exit Function
               Else
                  Dim oRet As New NTSEventArgs("INPUTPWD", oApp.Tr(Me, 130021067829563285, "Per poter indicare una data antecedente a |" & NTSCDate(dtrRows.Rows(0).Item("mc_datmov")) & "| è necessario indicare la password"))
                  ' Prompts again after every wrong password. A blank answer reverts the date and
                  ' leaves; a case-insensitive match to strBloccoDataDocumentiPwd accepts it.
                  Do While True
                     ThrowRemoteEvent(oRet)
                     If oRet.RetValue.Trim = "" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130021069411313165, "Impossibile modificare la data.")))
                        e.ProposedValue = e.Row("et_datcom")
                        BeforeColUpdate_TESTA_et_datcom = True
                        Exit Function
                     ElseIf oRet.RetValue.ToLower = strBloccoDataDocumentiPwd.ToLower Then
                        Exit Do
                     Else
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130021069106840385, "Password errata. Riprovare.")))
                     End If
                  Loop
               End If
            End If
         End If
         ' Row 0 of dttEt still holds the old et_datcom, so et_datapag follows the new date only
         ' if it matched et_datpar or the old date. For example, et_datapag = et_datcom = 10/03
         ' and a new date of 12/03 gives 12/03, while a different et_datapag is kept.
         If NTSCDate(dttEt.Rows(0).Item("et_datapag")) = NTSCDate(dttEt.Rows(0).Item("et_datpar")) Or NTSCDate(dttEt.Rows(0).Item("et_datapag")) = NTSCDate(dttEt.Rows(0).Item("et_datcom")) Then
            dttEt.Rows(0).Item("et_datapag") = NTSCDate(e.ProposedValue).ToShortDateString
         End If
         ' The same rule applies to et_datcons, which is also filled when it holds the 1900-01-01
         ' empty value.
         If NTSCDate(dttEt.Rows(0).Item("et_datcons")) = New Date(1900, 1, 1) Or NTSCDate(dttEt.Rows(0).Item("et_datcons")) = NTSCDate(dttEt.Rows(0).Item("et_datcom")) Then
            dttEt.Rows(0).Item("et_datcons") = NTSCDate(e.ProposedValue).ToShortDateString
         End If
         ' New documents always copy the date to et_dtcomiva. Existing ones copy it only when
         ' et_tipork is neither "Q" nor "R".
         If bNew Or (NTSCStr(e.Row.Item("et_tipork")) <> "Q" And NTSCStr(e.Row.Item("et_tipork")) <> "R") Then
            e.Row.Item("et_dtcomiva") = e.ProposedValue
         End If
         BeforeColUpdate_TESTA_et_datcom = True
      Catch ex As Exception
         ' Every handler in this class ends with this same error routing.
         If GestErrorCallThrow() Then
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
         Else
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
         End If
      End Try
   End Function

   ''' <summary>
   ''' Looks up the destination in DESTDIV for the row's et_conto, stores its description in
   ''' xx_coddest and copies agent and carrier defaults from it.
   ''' </summary>
   Overridable Function BeforeColUpdate_TESTA_et_coddest(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
      Dim strRet As String = ""
      Dim dtrRows As New DataTable
      Try
         ' Zero (or a value NTSCInt reads as zero) clears the description and is accepted without
         ' a lookup.
         If NTSCInt(e.ProposedValue) = 0 Then
            e.Row.Item("xx_coddest") = ""
            BeforeColUpdate_TESTA_et_coddest = True
            Exit Function
         End If
         oCldGsre.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "DESTDIV", "N", strRet, dtrRows, NTSCStr(e.Row.Item("et_conto")))
         ' Success is judged by the returned rows, not by the ValCodiceDb result. With no row the
         ' value is reverted and False is returned.
         If dtrRows.Rows.Count = 0 Then
            e.ProposedValue = e.Row.Item(e.Column.ColumnName)
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222103750000, "Codice destinazione diversa inesistente (oppure codice cliente/fornitore non impostato)")))
            BeforeColUpdate_TESTA_et_coddest = False
            Exit Function
         Else
            e.Row.Item("xx_coddest") = strRet
            ' This rule holds for all four fields. A header value is replaced only when the
            ' destination value is nonzero and different, so dd_agente 5 over et_codagen 3 gives
            ' 5, while dd_agente 0 keeps 3.
            If NTSCInt(dtrRows.Rows(0).Item("dd_agente")) <> 0 And NTSCInt(e.Row.Item("et_codagen")) <> NTSCInt(dtrRows.Rows(0).Item("dd_agente")) Then
               e.Row.Item("et_codagen") = dtrRows.Rows(0).Item("dd_agente")
            End If
            If NTSCInt(dtrRows.Rows(0).Item("dd_agente2")) <> 0 And NTSCInt(e.Row.Item("et_codagen2")) <> NTSCInt(dtrRows.Rows(0).Item("dd_agente2")) Then
               e.Row.Item("et_codagen2") = dtrRows.Rows(0).Item("dd_agente2")
            End If
            If NTSCInt(dtrRows.Rows(0).Item("dd_vett")) <> 0 And NTSCInt(e.Row.Item("et_vettor")) <> NTSCInt(dtrRows.Rows(0).Item("dd_vett")) Then
               e.Row.Item("et_vettor") = dtrRows.Rows(0).Item("dd_vett")
            End If
            If NTSCInt(dtrRows.Rows(0).Item("dd_vett2")) <> 0 And NTSCInt(e.Row.Item("et_vettor2")) <> NTSCInt(dtrRows.Rows(0).Item("dd_vett2")) Then
               e.Row.Item("et_vettor2") = dtrRows.Rows(0).Item("dd_vett2")
            End If
         End If
         BeforeColUpdate_TESTA_et_coddest = True
      Catch ex As Exception
         If GestErrorCallThrow() Then
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
         Else
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
         End If
      End Try
   End Function

   ''' <summary>
   ''' Works like the first destination but only validates and sets xx_coddest2, judging success by
   ''' the ValCodiceDb return value.
   ''' </summary>
   Overridable Function BeforeColUpdate_TESTA_et_coddest2(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
      Dim strRet As String = ""
      Try
         If NTSCInt(e.ProposedValue) = 0 Then
            e.Row.Item("xx_coddest2") = ""
            BeforeColUpdate_TESTA_et_coddest2 = True
            Exit Function
         End If
         If Not oCldGsre.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "DESTDIV", "N", strRet, Nothing, NTSCStr(e.Row.Item("et_conto"))) Then
            e.ProposedValue = e.Row.Item(e.Column.ColumnName)
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222104062500, "Codice destinazione diversa 2 inesistente (oppure codice cliente/fornitore non impostato)")))
            BeforeColUpdate_TESTA_et_coddest2 = False
            Exit Function
         End If
         e.Row.Item("xx_coddest2") = strRet
         BeforeColUpdate_TESTA_et_coddest2 = True
      Catch ex As Exception
         If GestErrorCallThrow() Then
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
         Else
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
         End If
      End Try
   End Function

   Overridable Function BeforeColUpdate_TESTA_et_tipobf(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
      Dim dtrRows As New DataTable
      Dim dtrEsis As New DataTable
      Dim bFlgAcconto As Boolean = False
      Dim bAlterato As Boolean = False
      Dim strTipoFattAcc As String = ""
      Dim lCodPag As Integer = 0
      Try
         ' While bBlocchiAcconto is set, every change is reverted here and the handler returns
         ' True.
         If bBlocchiAcconto Then
            e.ProposedValue = e.Row.Item("et_tipobf")
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129629089019656249, "Il tipo bolla\fattura non può essere cambiato una volta iniziato il saldo di un documento di acconto.")))
            BeforeColUpdate_TESTA_et_tipobf = True
            Exit Function
         End If
         ' strTipoFattAcc receives the type description, which is written to xx_tipobf at the end.
         If Not oCldCore.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABTPBF", "N", strTipoFattAcc, dtrRows) Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129405077331751250, "Tipo bolla/fattura |" & NTSCInt(e.ProposedValue).ToString & "| non corretto")))
            e.ProposedValue = e.Row.Item(e.Column.ColumnName)
            BeforeColUpdate_TESTA_et_tipobf = False
            Exit Function
         Else
            If Not dtrRows Is Nothing Then
               If dtrRows.Rows.Count > 0 Then
                  ' Types flagged "S" or "E" are refused for the generic customer
                  ' lClienteGenerico. The next check also refuses them when et_tipork is "N".
                  If (NTSCStr(dtrRows.Rows(0).Item("tb_flacconto")) = "S" Or NTSCStr(dtrRows.Rows(0).Item("tb_flacconto")) = "E") And lClienteGenerico = NTSCInt(dttEt.Rows(0).Item("et_conto")) Then
                     ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129816447196253502, "Non è possibile usare un tipo bolla\fattura di Acconto o Saldo Acconto su un cliente privato generico")))
                     e.ProposedValue = e.Row.Item("et_tipobf")
                     BeforeColUpdate_TESTA_et_tipobf = False
                     Exit Function
                  End If

                  If (NTSCStr(dtrRows.Rows(0).Item("tb_flacconto")) = "S" Or NTSCStr(dtrRows.Rows(0).Item("tb_flacconto")) = "E") And NTSCStr(dttEt.Rows(0).Item("et_tipork")) = "N" Then
                     ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129841387642923080, "Non è possibile usare un tipo bolla\fattura di Acconto o Saldo Acconto nelle note di accredito.")))
                     e.ProposedValue = e.Row.Item("et_tipobf")
                     BeforeColUpdate_TESTA_et_tipobf = False
                     Exit Function
                  End If

                  ' Defaults from the type are copied only for new documents or when strTipo is
                  ' "C"; other documents keep their header values.
                  If bNew Or strTipo = "C" Then
                     e.Row.Item("et_codcena") = dtrRows.Rows(0).Item("tb_vcodcen")
                     e.Row.Item("et_coddivi") = dtrRows.Rows(0).Item("tb_coddivi")
                     ' When tb_new506 is "S", the counterpart, warehouse and causal values come
                     ' from the type. Otherwise they come from the lPeve and nPeve fields.
                     ' MagazSecondario runs in both branches before the remaining values are set.
                     If dtrRows.Rows(0).Item("tb_new506").ToString.ToUpper = "S" Then
                        e.Row.Item("et_controp") = dtrRows.Rows(0).Item("tb_tcontro")
                        e.Row.Item("et_magaz") = dtrRows.Rows(0).Item("tb_tmagazz")
                        e.Row.Item("et_caustra") = dtrRows.Rows(0).Item("tb_tcautra")
                        e.Row.Item("et_causale") = dtrRows.Rows(0).Item("tb_tcaumag")
                        MagazSecondario(e.Row, bFlgAcconto)
                        e.Row.Item("et_magaz2") = dtrRows.Rows(0).Item("tb_tmagazz2")
                     Else
                        e.Row.Item("et_controp") = lPeveContro
                        e.Row.Item("et_magaz") = nPeveMagazz
                        e.Row.Item("et_causale") = nPeveCaumag
                        MagazSecondario(e.Row, bFlgAcconto)
                        e.Row.Item("et_caustra") = nPeveCautra
                     End If

                     e.Row.Item("et_proforma") = dtrRows.Rows(0).Item("tb_tprofor").ToString
                     ' et_scorpo is taken from the type only for non-"S"/"E" types and when
                     ' bBlocchiEvasioneImp is off.
                     If (NTSCStr(dtrRows.Rows(0).Item("tb_flacconto")) <> "S" And NTSCStr(dtrRows.Rows(0).Item("tb_flacconto")) <> "E") And Not bBlocchiEvasioneImp Then
                        e.Row.Item("et_scorpo") = dtrRows.Rows(0).Item("tb_tscorpo").ToString
                     End If
                     e.Row.Item("xx_przbol") = dtrRows.Rows(0).Item("tb_przbol").ToString
                     ' The payment comes from LeggiCodpagaCltipb for the account and type pair. A
                     ' zero result keeps the current et_codpaga.
                     If NTSCInt(e.Row.Item("et_conto")) <> 0 And Not bNoPagamentiProposti Then
                        lCodPag = oCleComm.LeggiCodpagaCltipb(strDittaCorrente, NTSCInt(e.Row.Item("et_conto")), NTSCInt(e.ProposedValue))
                        If lCodPag <> 0 Then
                           e.Row.Item("et_codpaga") = lCodPag
                        End If
                     End If
                  End If
                  ' Both flags are cleared and then set from tb_flacconto: "S" sets
                  ' bFatturaAcconto, "E" sets bBlocchiAcconto, and any other value leaves both
                  ' false. The flag itself goes to the caller in the "FLAGACCON:" event.
                  bBlocchiAcconto = False
                  bFatturaAcconto = False
                  If NTSCStr(dtrRows.Rows(0).Item("tb_flacconto")) = "S" Then
                     bFatturaAcconto = True
                  ElseIf NTSCStr(dtrRows.Rows(0).Item("tb_flacconto")) = "E" Then
                     bBlocchiAcconto = True
                  End If
                  ThrowRemoteEvent(New NTSEventArgs("FLAGACCON:" & NTSCStr(dtrRows.Rows(0).Item("tb_flacconto")), ""))

                  oCldGsre.ValCodiceDb(NTSCStr(e.Row.Item("et_tipobf")), strDittaCorrente, "TABTPBF", "N", "", dtrEsis)
                  e.Row.Item("xx_tipobf") = strTipoFattAcc
               End If
            End If
         End If
         ' A successful lookup that returns no rows is accepted with none of the side effects
         ' above.
         BeforeColUpdate_TESTA_et_tipobf = True
      Catch ex As Exception
         If GestErrorCallThrow() Then
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
         Else
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
         End If
      End Try
   End Function

   Overridable Function BeforeColUpdate_TESTA_et_codpaga(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
      Dim dtrRows As New DataTable
      Try
         ' A zero code clears et_speinc and, unless bNoPropoScontoPag is set, et_scopag. Both are
         ' left alone while bInApertura is set.
         If NTSCInt(e.ProposedValue) = 0 Then
            If Not bInApertura Then
               If Not bNoPropoScontoPag Then
                  e.Row.Item("et_scopag") = 0
               End If
               e.Row.Item("et_speinc") = 0
            End If
            BeforeColUpdate_TESTA_et_codpaga = True
            Exit Function
         End If

         ' A code equal to et_codpaga2 is swapped back to the current et_codpaga when
         ' et_pagato2valu is zero. Validation below then runs on that current code.
         If NTSCInt(e.ProposedValue) = NTSCInt(dttEt.Rows(0).Item("et_codpaga2")) And NTSCInt(dttEt.Rows(0).Item("et_pagato2valu")) = 0 Then
            e.ProposedValue = e.Row.Item("et_codpaga")
         End If
         ValCodice(e, "PAGA", "xx_codpaga", oApp.Tr(Me, 129570006642812500, "Codice pagamento |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", dtrRows)
         If dtrRows.Rows.Count > 0 Then
            ' A tb_tipincecr of a single space rejects the code. The code is reverted, and
            ' ValCodice is run again on the old code so xx_codpaga and dtrRows match it again.
            If NTSCStr(dtrRows.Rows(0).Item("tb_tipincecr")) = " " Then
               e.ProposedValue = e.Row.Item("et_codpaga")
               ValCodice(e, "PAGA", "xx_codpaga", oApp.Tr(Me, 129570006722031250, "Codice pagamento |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", dtrRows)
               BeforeColUpdate_TESTA_et_codpaga = False
               Exit Function
            End If
            bPaga1Riba = False
            ' If MessaggiTesserePrepagate returns False, the code is reverted and the handler
            ' returns False.
            If Not MessaggiTesserePrepagate(dtrRows, True) Then
               e.ProposedValue = e.Row.Item("et_codpaga")
               BeforeColUpdate_TESTA_et_codpaga = False
               Exit Function
            End If
            ' dttPaga1 keeps the lookup rows of the accepted code for later use in this class.
            dttPaga1 = dtrRows
         Else
            ' With no rows found, the Riba flag, et_speinc and (unless bNoPropoScontoPag)
            ' et_scopag are reset, just as for a zero code.
            bPaga1Riba = False
            If Not bNoPropoScontoPag Then
               e.Row.Item("et_scopag") = 0
            End If
            e.Row.Item("et_speinc") = 0
         End If
         BeforeColUpdate_TESTA_et_codpaga = True
      Catch ex As Exception
         If GestErrorCallThrow() Then
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
         Else
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
         End If
      End Try
   End Function

End Class
