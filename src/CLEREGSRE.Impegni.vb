' Builds and maintains the selectable rows of a picking grid. CercaRigheDaEvadere, CercaAcconti
' and CercaComande fill a DataTable through oCldGsre, and CercaRigheDaEvadere then reworks the
' fulfilled quantities and net prices before attaching the column-change handlers.
' BeforeColUpdateIMPE and AfterColUpdateIMPE dispatch by reflection to public methods named after
' the edited column. The two handlers share strPrevCelValue so that an edit leaving the value
' unchanged skips the After logic. SalvaIMPE runs TestPreSalvaIMPE and then commits the table.
Imports System.Data
Imports System.Math
Imports System.Windows.Forms
Imports SytaVan.CLN__STD
Imports SytaVan.CLN__STR
Imports System.Reflection

Partial Public Class CLEREGSRE
  Inherits CLERECORE


  ''' <summary>
  ''' Returns True only when every step succeeds. On a handled error that is raised as a remote
  ''' event instead of thrown, control leaves the Catch with no Return, so the function yields
  ''' False.
  ''' </summary>
  Public Overridable Function CercaRigheDaEvadere(ByRef dttZoom As DataTable) As Boolean

    Dim drwEcOrd(), drwMovmag() As DataRow
    Dim dtt As New DataTable
    Dim dtt00, dttQuanta As New DataTable
    Dim i As Integer
    Dim drw, drwComanda As DataRow
    Dim j As Integer
    Dim drwCurr As DataRow

    Try

      If oCldGsre.CercaRigheDaEvadere(strDittaCorrente, bModTCO, NTSCInt(dttEt.Rows(0)("et_conto")), dttZoom) = False Then
        Return False
      End If
      ' Marks the loaded rows Unchanged, so the adjustments below are the only pending changes
      ' when the table is committed again.
      dttZoom.AcceptChanges()

      ' For an existing document, its own quantities are already counted in the order rows, so
      ' they are given back as open quantity. For example, mo_quaeva 10 with mm_quant 4 becomes 6,
      ' and xx_quadaeva grows by 4.
      If bNew = False Then
        If strTipo <> "C" Then
          ' debbono essere presi i dati dal documento di evasione
          If oCldGsre.GetOrdiniEvasiDaMovmag(strDittaCorrente, NTSCStr(dttEt.Rows(0)("et_tipork")), NTSCInt(dttEt.Rows(0)("et_anno")), NTSCStr(dttEt.Rows(0)("et_serie")), NTSCInt(dttEt.Rows(0)("et_numcom")), dtt) = False Then
            Return False
          End If
          For Each drw In dtt.Rows
            ' Rows with mm_salcon "S" are skipped, so their quantity stays counted as fulfilled.
            If drw("mm_salcon").ToString() <> "S" Then

              ' Matches on order type, year, series, number and row. Only the first match is
              ' updated.
              drwMovmag = dttZoom.Select("mo_tipork = " & CStrSQL(drw("mm_ortipo")) & _
                                         " AND mo_anno = " & drw("mm_oranno").ToString & _
                                         " AND mo_serie = " & CStrSQL(drw("mm_orserie")) & _
                                         " AND mo_numord = " & drw("mm_ornum").ToString & _
                                         " AND mo_riga = " & drw("mm_orriga").ToString)
              If drwMovmag.Length > 0 Then
                drwMovmag(0)("mo_quaeva") = ArrDbl(NTSCDec(drwMovmag(0)("mo_quaeva")) - NTSCDec(drw("mm_quant")), 3)
                'se è un normale docmag con almeno una riga assegnata non trasferita allora è pronto
                If NTSCInt(drw("mm_npnum")) > 0 Then
                  drwMovmag(0)("mo_quapre") = ArrDbl(NTSCDec(drwMovmag(0)("mo_quapre")) + NTSCDec(drw("mm_quant")), 3)
                End If
                ' la quantita da evadere serve per confronti in fase di controlli
                drwMovmag(0)("xx_quadaeva") = ArrDbl(NTSCDec(drwMovmag(0)("xx_quadaeva")) + NTSCDec(drw("mm_quant")), 3)
              End If
            End If
          Next

        Else
          ' For type "C", rows tagged with this document's et_numcom lose the tag, so they are
          ' shown as free again.
          For Each drwComanda In dttZoom.Select("xx_comanda = " & NTSCInt(dttEt.Rows(0)("et_numcom")))
            drwComanda("xx_comanda") = DBNull.Value
          Next
        End If
      End If

      ' Quantities from the dttEc rows that point to an order row are added on top of the
      ' fulfilled quantity. Sorting groups the rows by order key.
      If Not dttEc Is Nothing AndAlso dttEc.Rows.Count > 0 Then
        'Ritrovo le eventuali commesse da fatture vendita immediate
        drwEcOrd = dttEc.Select("ec_ornum <> 0", "ec_ortipo, ec_oranno, ec_orserie, ec_ornum, ec_orriga")
        For i = 0 To drwEcOrd.Length - 1
          drwMovmag = dttZoom.Select("mo_tipork = " & CStrSQL(drwEcOrd(i)("ec_ortipo")) & _
                                     " AND mo_anno = " & drwEcOrd(i)("ec_oranno").ToString & _
                                     " AND mo_serie = " & CStrSQL(drwEcOrd(i)("ec_orserie")) & _
                                     " AND mo_numord = " & drwEcOrd(i)("ec_ornum").ToString & _
                                     " AND mo_riga = " & drwEcOrd(i)("ec_orriga").ToString)
          If drwMovmag.Length > 0 Then
            ' Reads row 0 of the article data. If the article is not found, the resulting
            ' exception is handled by the Catch.
            ValidaCodiceArticolo(NTSCStr(drwEcOrd(i)("ec_codart")), "", dtt00)
            ' An ar_codtagl of 0 means no size grid, and the whole quantity goes to mo_quaeva.
            ' Otherwise it goes to each of the 24 size columns whose tb_dest value equals
            ' ec_tctaglia.
            If NTSCInt(dtt00.Rows(0)("ar_codtagl")) = 0 Then
              drwMovmag(0)("mo_quaeva") = ArrDbl(NTSCDec(drwMovmag(0)("mo_quaeva")) + NTSCDec(drwEcOrd(i)("ec_quant")), 3)
            Else
              ' aggiorno le quantita nel form del taglio cosi com'è legato al codice documento(mo_docum) per articolo serve solo per il client e non passa attraverso il setresultset
              oCldGsre.ValCodiceDb(NTSCStr(dtt00.Rows(0)("ar_codtagl")), strDittaCorrente, "TABTAGL", "N", "", dttQuanta)
              For j = 1 To 24
                If NTSCStr(dttQuanta.Rows(0)("tb_dest" & strSuffisso00(j))) = NTSCStr(drwEcOrd(i)("ec_tctaglia")) Then
                  drwMovmag(0)("mo_quaeva" & strSuffisso00(j)) = ArrDbl(NTSCDec(drwMovmag(0)("mo_quaeva" & strSuffisso00(j))) + NTSCDec(drwEcOrd(i)("ec_quant")), 3)
                End If
              Next
            End If
          End If
        Next
        ' Removes rows whose fulfilled quantity reaches the ordered one, for example mo_quant 5
        ' with mo_quaeva 5. Rows with mo_quant 0 or less are kept. This purge runs only when dttEc
        ' has rows.
        drwMovmag = dttZoom.Select("mo_quant > 0 AND mo_quaeva >= mo_quant")
        For i = 0 To drwMovmag.Length - 1
          drwMovmag(i).Delete()
        Next
      End If

      ' Drops the rows deleted above from the table for good.
      dttZoom.AcceptChanges()

      ' tolti sconti dal prezzo
      For Each drwCurr In dttZoom.Rows
        ' The six discounts apply in cascade, each on the price already reduced. For example, 100
        ' with 10% and then 5% becomes 90 and then 85.5. The result is then rounded to the
        ' decimals given by TrovaNdec(0).
        drwCurr("xx_prezzonetto") = NTSCDec(drwCurr("xx_prezzonetto")) - ((NTSCDec(drwCurr("xx_prezzonetto")) * NTSCDec(drwCurr("mo_scont1"))) / 100)
        drwCurr("xx_prezzonetto") = NTSCDec(drwCurr("xx_prezzonetto")) - ((NTSCDec(drwCurr("xx_prezzonetto")) * NTSCDec(drwCurr("mo_scont2"))) / 100)
        drwCurr("xx_prezzonetto") = NTSCDec(drwCurr("xx_prezzonetto")) - ((NTSCDec(drwCurr("xx_prezzonetto")) * NTSCDec(drwCurr("mo_scont3"))) / 100)
        drwCurr("xx_prezzonetto") = NTSCDec(drwCurr("xx_prezzonetto")) - ((NTSCDec(drwCurr("xx_prezzonetto")) * NTSCDec(drwCurr("mo_scont4"))) / 100)
        drwCurr("xx_prezzonetto") = NTSCDec(drwCurr("xx_prezzonetto")) - ((NTSCDec(drwCurr("xx_prezzonetto")) * NTSCDec(drwCurr("mo_scont5"))) / 100)
        drwCurr("xx_prezzonetto") = NTSCDec(drwCurr("xx_prezzonetto")) - ((NTSCDec(drwCurr("xx_prezzonetto")) * NTSCDec(drwCurr("mo_scont6"))) / 100)
        drwCurr("xx_prezzonetto") = ArrDbl(NTSCDec(drwCurr("xx_prezzonetto")), oCldGsre.TrovaNdec(0))

      Next

      dttZoom.AcceptChanges()
      ' Keeps the prepared table for the rest of the class.
      dttRigheDaEvadere = dttZoom

      ' The handlers are attached only after all loading edits, so those edits never trigger the
      ' column rules.
      AddHandler dttZoom.ColumnChanging, AddressOf BeforeColUpdateIMPE
      AddHandler dttZoom.ColumnChanged, AddressOf AfterColUpdateIMPE

      Return True

    Catch ex As Exception

      ' GestErrorCallThrow decides whether the error is rethrown as an NTSException or sent as a
      ' remote event.
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If

    End Try

  End Function

  ''' <summary>
  ''' Passes the customer, et_scorpo, et_commeca and the short-date form of et_datcom. It returns
  ''' False when the data layer fails or when an error is reported as a remote event.
  ''' </summary>
  Public Overridable Function CercaAcconti(ByRef dttZoom As DataTable) As Boolean

    Try
      If oCldGsre.CercaAcconti(strDittaCorrente, NTSCInt(dttEt.Rows(0)("et_conto")), _
      NTSCStr(dttEt.Rows(0)("et_scorpo")), NTSCInt(dttEt.Rows(0)("et_commeca")), NTSCDate(dttEt.Rows(0)("et_datcom")).ToShortDateString, dttZoom) = False Then
        Return False
      End If

      dttZoom.AcceptChanges()
      Return True

    Catch ex As Exception

      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If

    End Try

  End Function

  ''' <summary>
  ''' Filters by customer, lClienteGenerico and the tb_codstab of the first row of dttNegozio, which
  ''' must exist.
  ''' </summary>
  Public Overridable Function CercaComande(ByRef dttZoom As DataTable) As Boolean

    Try

      If oCldGsre.CercaComande(strDittaCorrente, NTSCInt(dttEt.Rows(0)("et_conto")), lClienteGenerico, NTSCInt(dttNegozio.Rows(0)("tb_codstab")), dttZoom) = False Then
        Return False
      End If
      dttZoom.AcceptChanges()
      Return True

    Catch ex As Exception

      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If

    End Try

  End Function

  ''' <summary>
  ''' Runs before a cell value is stored. It validates the new value, then calls
  ''' BeforeColUpdateIMPE_ plus the lower-cased column name if such a public method exists.
  ''' </summary>
  Public Overridable Sub BeforeColUpdateIMPE(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
    Dim strErr As String = ""
    Dim mtdMethod As MethodInfo
    Dim strMethodName As String

    Try

      ' For an unchanged value, the column name is queued in strPrevCelValue so AfterColUpdateIMPE
      ' skips this edit.
      If ValoriUguali(e.ProposedValue.ToString, e.Row(e.Column.ColumnName).ToString) Then
        strPrevCelValue &= e.Column.ColumnName.ToUpper & ";"
        Exit Sub
      End If

      If Not CheckCellaShort(e, strErr) Then
        ' The validation message is thrown and then passes through the Catch below like any other
        ' error.
        Throw (New NTSException(Me.oApp.Tr(Me, 128067822802778673, strErr)))
      End If
      strMethodName = "BeforeColUpdateIMPE_" & e.Column.ColumnName.ToLower()
      mtdMethod = Me.GetType.GetMethod(strMethodName)
      If Not mtdMethod Is Nothing Then
        mtdMethod.Invoke(Me, New Object() {sender, e})
      End If

      ' "xx_quadaeva" is 11 characters long, so only the per-size columns with a suffix take this
      ' path. The plain column reaches its own rule through reflection.
      If (e.Column.ColumnName.ToLower.Contains("xx_quadaeva") And e.Column.ColumnName.Length > 11) Then
        BeforeColUpdateIMPE_xx_quadaevatco(sender, e)
      End If

    Catch ex As Exception

      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If

    End Try
  End Sub

  ''' <summary>
  ''' A positive quantity selects the row. The flag becomes "C" for a quantity below the residual
  ''' xx_qtares and "S" otherwise. With xx_qtares 10, a quantity of 4 gives "C", while 0, 10 or 12
  ''' give "S".
  ''' </summary>
  Public Overridable Sub BeforeColUpdateIMPE_xx_quadaeva(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

    Try

      If NTSCDec(e.ProposedValue) > 0 Then
        e.Row("xx_seleziona") = "S"
      End If

      If NTSCDec(e.ProposedValue) = 0 Then
        e.Row("xx_flevasdaeva") = "S"
      ElseIf NTSCDec(e.ProposedValue) < NTSCDec(e.Row("xx_qtares")) Then
        e.Row("xx_flevasdaeva") = "C"
      Else
        e.Row("xx_flevasdaeva") = "S"
      End If

    Catch ex As Exception

      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If

    End Try
  End Sub

  ''' <summary>
  ''' Checks a per-size quantity against that size's residual, mo_quant minus mo_quaeva with the
  ''' same suffix. For example, mo_quant03 8 and mo_quaeva03 5 allow at most 3.
  ''' </summary>
  Public Overridable Sub BeforeColUpdateIMPE_xx_quadaevatco(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
    Dim dblSaldoDaEvadere As Decimal = 0
    Try

      dblSaldoDaEvadere = NTSCDec(e.Row("mo_quant" & e.Column.ColumnName.Substring(11))) - NTSCDec(e.Row("mo_quaeva" & e.Column.ColumnName.Substring(11)))
      If NTSCDec(e.ProposedValue) > dblSaldoDaEvadere Then
        ' Putting back the current value turns the rejected edit into no change, and the user gets
        ' a warning instead of an error.
        e.ProposedValue = e.Row(e.Column.ColumnName)
        ThrowRemoteEvent(New NTSEventArgs("", Me.oApp.Tr(Me, 128584288510312500, "ATTENZIONE" & vbNewLine & _
                                                         "La quantità da evadere non può essere superiore a |" & dblSaldoDaEvadere.ToString(oApp.FormatQta) & "|.")))
        Exit Sub
      End If

    Catch ex As Exception

      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If

    End Try
  End Sub

  ''' <summary>
  ''' Runs after a value is stored. It first consumes one queued entry for this column from
  ''' strPrevCelValue, if present, and exits. Otherwise it notifies the caller with "GRIAGG" and the
  ''' table and column names, ends the edit, and dispatches to AfterColUpdateIMPE_ plus the column
  ''' name.
  ''' </summary>
  Public Overridable Sub AfterColUpdateIMPE(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
    Dim mtdMethod As MethodInfo
    Dim strMethodName As String
    Try
      If strPrevCelValue.Contains(e.Column.ColumnName.ToUpper & ";") Then
        strPrevCelValue = strPrevCelValue.Remove(strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";"), e.Column.ColumnName.ToUpper.Length + 1)
        Exit Sub
      End If

      ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName & "§" & e.Column.ColumnName))

      e.Row.EndEdit()
      ' serve scatenare doppio after per calcolare il valore liquidi tcoadac.aftercolaupdate..asAggiornaDataTableChiamante
      e.Row.EndEdit()

      strMethodName = "AfterColUpdateIMPE_" & e.Column.ColumnName.ToLower()
      mtdMethod = Me.GetType.GetMethod(strMethodName)
      If Not mtdMethod Is Nothing Then
        mtdMethod.Invoke(Me, New Object() {sender, e})
      End If

      If (e.Column.ColumnName.ToLower.Contains("xx_quadaeva") And e.Column.ColumnName.Length > 11) Then
        AfterColUpdateIMPE_xx_quadaevatco(sender, e)
      End If

    Catch ex As Exception

      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If

    End Try
  End Sub

  ''' <summary>
  ''' Only for articles with a size grid, the total xx_quadaeva becomes the sum of the 24 size
  ''' quantities, floored at 0. Writing it raises the change events again, so the xx_quadaeva rules
  ''' also run for the total.
  ''' </summary>
  Public Overridable Sub AfterColUpdateIMPE_xx_quadaevatco(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
    Dim dblTotevato As Decimal = 0
    Dim dttArtCorr As New DataTable
    Dim i As Integer = 0
    Try
      ValidaCodiceArticolo(NTSCStr(e.Row("mo_codart")), "", dttArtCorr)
      ' controllo delle taglie e colori
      If NTSCInt(dttArtCorr.Rows(0)("ar_codtagl")) = 0 Then Exit Sub
      For i = 1 To 24
        dblTotevato += NTSCDec(e.Row("xx_quadaeva" & strSuffisso00(i)))
      Next
      ' se si cancella l'ultimo quantita è vuoto e va a primo rec nel filtro non salva la valorizzazione perche il mo_quaeva ha minore di 0
      If dblTotevato < 0 Then dblTotevato = 0
      e.Row("xx_quadaeva") = dblTotevato

    Catch ex As Exception

      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If

    End Try
  End Sub


  ''' <summary>
  ''' Selecting a row with no quantity proposes the whole residual xx_qtares. That write in turn
  ''' fires the xx_quadaeva handlers.
  ''' </summary>
  Public Overridable Sub AfterColUpdateIMPE_xx_seleziona(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

    Try

      If NTSCStr(e.Row("xx_seleziona")) = "S" Then
        If NTSCDec(e.Row("xx_quadaeva")) = 0 Then
          e.Row("xx_quadaeva") = e.Row("xx_qtares")
        End If
      End If

    Catch ex As Exception

      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If

    End Try
  End Sub

  ''' <summary>
  ''' Commits the edited rows only after TestPreSalvaIMPE accepts them. A rejection leaves the
  ''' pending changes in place.
  ''' </summary>
  Public Overridable Function SalvaIMPE(ByRef dttZoom As DataTable) As Boolean

    Try

      If TestPreSalvaIMPE(dttZoom) = False Then
        Return False
      End If
      dttZoom.AcceptChanges()

      Return True
    Catch ex As Exception

      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If

    End Try

  End Function

End Class
