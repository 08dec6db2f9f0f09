' Keeps a sales document consistent as its header columns (et_*) and body columns (ec_*) are
' edited. The header handlers run after a value changes. They work out dependent header fields,
' reapply commercial conditions to every body row, and recompute promotions or totals. The UI is
' told of changes through ThrowRemoteEvent codes. BeforeColUpdate_CORPO runs before a body cell
' changes: it drops unchanged values, sets up new rows, validates the cell, and then calls a
' per-column handler found by reflection. Every handler sends errors through GestError, which
' either rethrows them or raises them as an event.
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLU__STR
Imports System.Reflection

Partial Public Class CLEREGSRE
  Inherits CLERECORE


  Public Overridable Function AfterColUpdate_TESTA_et_listino(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
    Dim dtt As New DataTable
    Dim i As Integer
    Dim stmp As String()
    Try

      'Pongo per default il flag di blocco visibilità dei prezzi a false
      bBloccoVisPrezzi = False

      If LeggiPers("RetailListiniNoPrezzi", dtt) Then
        ' The setting is a comma-separated list of price lists. With "3, 7," and et_listino 7, the
        ' parts are "3", " 7" and "". The blank part is skipped, and " 7" trimmed matches, so
        ' BLCVISPRZ is raised and the flag is set.
        stmp = NTSCStr(dtt.Rows(0).Item("val")).Split(New Char() {","c})
        For i = 0 To stmp.Length - 1
          If ((stmp(i).Trim()) <> "") And NTSCInt(stmp(i).Trim()) = NTSCInt(dttEt.Rows(0).Item("et_listino")) Then
            ThrowRemoteEvent(New NTSEventArgs("BLCVISPRZ", ""))
            'Flag booleano per determinare se il prezzo dell'articolo è visibile o no
            bBloccoVisPrezzi = True
          End If
        Next
      End If

      ' SBLVISPRZ is raised only when no listed price list matched, so the UI gets exactly one of
      ' the two visibility signals.
      If bBloccoVisPrezzi = False Then
        ThrowRemoteEvent(New NTSEventArgs("SBLVISPRZ", ""))
      End If

      'Per ricalcolare le promo sulle righe subito senza cambiare finestra
      bInValidazArtico = True
      ' Each row's commercial conditions are reapplied under the new price list before its values
      ' are set. The flag stays set for the whole loop.
      For i = 0 To dttEc.Rows.Count - 1
        SettaCondCommerciali(True, False, False, dttEc.Rows(i), 0, 0, 0, False) : SettaValoriRiga(dttEc.Rows(i))
      Next
      bInValidazArtico = False

      ' Promotions are recalculated only after every row has been repriced, so they see the new
      ' row values.
      CalcolaPromozioni()
      Return True
    Catch ex As Exception
      ' When GestErrorCallThrow is true the error is rethrown as NTSException. Otherwise it goes
      ' to the UI as an event with an empty code, and the function returns its default False.
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
    End Try
  End Function

  Public Overridable Function AfterColUpdate_TESTA_et_codtes(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
    Try
      ThrowRemoteEvent(New NTSEventArgs("TESSERACL", ""))
      ' The points total is cleared before promotions are reloaded for the new card and then
      ' recalculated. Loading must come before calculating.
      dttEt.Rows(0)("xx_totpunti") = 0
      CaricaPromozioni()
      CalcolaPromozioni()

    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
    End Try
  End Function


  Public Overridable Function AfterColUpdate_TESTA_et_datcom(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
    Try
      ' Keeps et_anno equal to the year of the document date.
      e.Row("et_anno") = NTSCDate(e.Row("et_datcom")).Year
      ThrowRemoteEvent(New NTSEventArgs("AGGDATDOC", ""))
    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
    End Try
  End Function

  Public Overridable Function AfterColUpdate_TESTA_et_tipobf(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
    Try
      ' The price list is derived from the account and the destination together.
      e.Row("et_listino") = CalcolaListinoCliente(NTSCInt(e.Row("et_conto")), NTSCInt(e.Row("et_coddest")))
      Return True
    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
    End Try
  End Function

  Public Overridable Function AfterColUpdate_TESTA_et_coddest(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
    Dim i As Integer = 0, lList As Integer
    Dim dtt As New DataTable
    Try
      bInValidazArtico = True

      'Questo deve toccare comunque perchè se un documento di uno è già ricalcolato, cambiando la destinazione, deve ricalcolare
      lList = CalcolaListinoCliente(NTSCInt(e.Row("et_conto")), NTSCInt(e.Row("et_coddest")))
      ' et_listino is written only when the derived list differs, so an unchanged list causes no
      ' extra column change.
      If lList <> NTSCInt(e.Row("et_listino")) Then e.Row("et_listino") = lList
      ' The customer's port is set first. Only mode 1 with a destination found replaces it with
      ' the destination's port.
      e.Row("et_porto") = dttClie.Rows(0)("an_porto")
      ' A zero destination means no destination. Customer defaults apply, except that acuradi "X"
      ' is left alone, and carriers are copied only when nTipoVettore0Coddest is nonzero.
      If NTSCInt(e.ProposedValue) = 0 Then
        ' Se l'acuradi non è fisso (cioè X) lo riporto, altrimenti lo lascio vuoto
        If NTSCStr(dttClie.Rows(0)("an_acuradi")) <> "X" Then
          e.Row("et_acuradi") = NTSCStr(dttClie.Rows(0)("an_acuradi"))
        End If


        If nTipoVettore0Coddest = 0 Then
        Else
          e.Row("et_vettor") = dttClie.Rows(0)("an_vett")
          e.Row("et_vettor2") = dttClie.Rows(0)("an_vett2")
        End If

      Else
        oCldGsre.ValCodiceDb(NTSCInt(e.Row("et_coddest")).ToString, strDittaCorrente, "DESTDIV", "N", "", dtt, dttClie.Rows(0)("an_conto").ToString, "", "")
        ' If the destination is not found, only the port and price list have changed.
        If dtt.Rows.Count = 0 Then
        Else

          'Se acuradi fisso nella destinazione, non lo modifico
          If NTSCStr(dtt.Rows(0)("dd_acuradi")) <> "X" Then
            e.Row("et_acuradi") = NTSCStr(dtt.Rows(0)("dd_acuradi"))
          Else
            'Se acuradi fisso nel cliente non lo modifico
            If NTSCStr(dttClie.Rows(0)("an_acuradi")) <> "X" Then
              e.Row("et_acuradi") = NTSCStr(dttClie.Rows(0)("an_acuradi"))
            End If
          End If

          ' Mode -1 copies the destination's carriers even when they are zero. Mode 1 falls back
          ' to the customer's carrier, field by field, when the destination's is zero. Any other
          ' mode leaves the carriers as they are.
          If nTipoVettore0Coddest = -1 Then
            e.Row("et_vettor") = dtt.Rows(0).Item("dd_vett")
            e.Row("et_vettor2") = dtt.Rows(0).Item("dd_vett2")
          ElseIf nTipoVettore0Coddest = 1 Then
            If NTSCInt(dtt.Rows(0).Item("dd_vett")) <> 0 Then
              e.Row("et_vettor") = dtt.Rows(0).Item("dd_vett")
            Else
              e.Row("et_vettor") = dttClie.Rows(0)("an_vett")
            End If
            If NTSCInt(dtt.Rows(0).Item("dd_vett2")) <> 0 Then
              e.Row("et_vettor2") = dtt.Rows(0).Item("dd_vett2")
            Else
              e.Row("et_vettor2") = dttClie.Rows(0)("an_vett2")
            End If

            If NTSCStr(dtt.Rows(0)("dd_porto")) <> "" Then
              e.Row("et_porto") = dtt.Rows(0).Item("dd_porto")
            Else
              e.Row("et_porto") = dttClie.Rows(0)("an_porto")
            End If
          Else
          End If
        End If
      End If

      If Not bNoCercaPrezzoCambioDestinazione Then
        ' Rows whose code is "D" or "M" have no article to look up. dtt is reused here for the
        ' article record.
        For i = 0 To dttEc.Rows.Count - 1
          'Salto se è un articolo descrittivo
          If NTSCStr(dttEc.Rows(i).Item("ec_codart")) = "D" Or NTSCStr(dttEc.Rows(i).Item("ec_codart")) = "M" Then Continue For
          ValidaCodiceArticolo(NTSCStr(dttEc.Rows(i).Item("ec_codart")), "", dtt)
          If dtt.Rows.Count > 0 Then
            SettaCondCommerciali(True, True, False, dttEc.Rows(i), NTSCInt(dtt.Rows(0).Item("ar_clascon")), nClscan, 0, False) : SettaValoriRiga(dttEc.Rows(i))
          End If

        Next
      End If

      bInValidazArtico = False


      Return True
    Catch ex As Exception
      ' The flag is cleared here too, so a failure does not leave later edits treated as still
      ' inside validation.
      bInValidazArtico = False
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
    End Try
  End Function

  Public Overridable Function AfterColUpdate_TESTA_et_porto(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
    Try
      ' Port and carrier both affect the document totals, so totals are recomputed after either
      ' one changes.
      CalcolaTotali()
    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
    End Try
  End Function

  Public Overridable Function AfterColUpdate_TESTA_et_vettor(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
    Try
      CalcolaTotali()
    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
    End Try
  End Function

  Public Overridable Sub BeforeColUpdate_CORPO(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
    Dim sError As String = ""
    Dim metodo As MethodInfo
    Dim ms As String
    Try


      ' Rows not yet attached to a table are ignored.
      If e.Row.RowState = DataRowState.Detached Then Return
      'Controlla che la cella sia stata cambiata
      If ValoriUguali(NTSCStr(e.ProposedValue), e.Row(e.Column.ColumnName).ToString) Then
        ' An unchanged value only records the column as "NAME;" and stops. No checks or handlers
        ' run.
        strPrevCelValue = e.Column.ColumnName.ToUpper + ";"
        Return
      End If
      'Gestisce la nuova riga inserita
      If e.Column.ColumnName <> "ec_riga" AndAlso e.Row("ec_riga").ToString = "0" Then CorpoOnAddNewRow(sender, e)

      If Not CheckCellaShort(e, sError) Then Throw New NTSException(oApp.Tr(Me, 128740036239935000, sError))

      ' For column "ec_quant" the name is "BeforeColUpdate_CORPO_ec_quant". GetMethod matches
      ' case-sensitively and only public members, so a handler must use the lowercase column name
      ' and be public, or it is silently skipped. An exception inside the handler arrives wrapped
      ' in TargetInvocationException.
      ms = "BeforeColUpdate_CORPO_" + e.Column.ColumnName.ToLower
      metodo = Me.GetType().GetMethod(ms)
      If Not metodo Is Nothing Then metodo.Invoke(Me, New Object() {sender, e})
    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
    End Try
  End Sub

End Class
