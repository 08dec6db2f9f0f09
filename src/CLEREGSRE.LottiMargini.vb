' Splits a document line's quantity across the lots returned for its article, checks whether the
' transport sheet can be opened for the current document header, and adds unbound price,
' VAT-inclusive price, markup and margin columns to the lines. ScaricaLottox first asks
' ScaricaLottox_Check whether the line qualifies, then fills the original row with the first lot
' and appends copied rows to the same table for the others. AggiungiColonneUnbound fills the price
' columns for every line and hands each row to CalcolaMargineRicarico. The code reads the header
' from the first row of dttEt and the article data from dttArti. Errors are either rethrown or
' raised as a remote event, depending on GestErrorCallThrow.
Imports SytaVan.CLN__STD

Partial Public Class CLEREGSRE
  Inherits CLERECORE


#Region " Dichiarazioni "

  'In caso di forzatura della quantita', i colli verranno caricati per la 
  '   stessa quantita' (flag abilitabile esclusivamente da CLIENT_PERS)

#End Region

#Region " Gestione Scarico Lotto/X "

  'scarico il lotto/x come rettifiche
  Public Overridable Function ScaricaLottox(ByVal nRow As Integer, ByRef dttCorpo As DataTable) As Boolean

    Dim dtrEc As DataRow = Nothing
    Dim dttDatiLotti As New DataTable
    Dim nQtaLotto As Decimal
    Dim nQtaResiduo As Decimal = 0
    Dim dttEc As New DataTable
    Dim nI As Integer = 0
    ' Saved so the Finally block can restore bModifColliSuQuant, which is raised at 55 only for
    ' the time of the split.
    Dim bModifColliSuQuantOld As Boolean = Me.bModifColliSuQuant
    Dim sSalcon As String = ""

    Try
      dtrEc = dttCorpo.Rows(nRow)
      ' A line that does not qualify is not an error, so the function reports success and leaves
      ' the row untouched.
      If Not ScaricaLottox_Check(dtrEc) Then Return True

      ' Reloads dttArti for this article, because ar_tipscarlotx is read from it in the lot search
      ' below.
      Me.ValidaCodiceArticolo(NTSCStr(dtrEc("ec_codart")), "", Me.dttArti)

      ' When xxo_esist is -1, the first warehouse and causal code are used, otherwise the second
      ' ones. A False result aborts the whole split. dttDatiLotti receives the candidate lots in
      ' order, with their stock in lp_esist and their number in alo_lotto.
      If Not CType(Me.oCleComm, CLELBMENU).ScaricaLottox_CercaLotti(Me.strDittaCorrente, dtrEc("ec_codart").ToString, _
                                     NTSCInt(dtrEc("ec_fase")), NTSCInt(Me.dttEt.Rows(0)("et_conto")), _
                                     NTSCStr(Me.dttArti.Rows(0)("ar_tipscarlotx")), _
                                     NTSCDate(Me.dttEt.Rows(0)("et_datcom")).ToShortDateString, _
                                     NTSCInt(IIf(NTSCInt(dtrEc("xxo_esist")) = -1, NTSCInt(dtrEc("ec_magaz")), NTSCInt(dtrEc("ec_magaz2")))), _
                                     NTSCDec(dtrEc("ec_quant")), _
                                     NTSCStr(Me.dttEt.Rows(0)("et_tipork")), NTSCInt(Me.dttEt.Rows(0)("et_tipobf")), _
                                     NTSCInt(IIf(NTSCInt(dtrEc("xxo_esist")) = -1, NTSCInt(dtrEc("ec_causale")), NTSCInt(dtrEc("ec_causale2")))), _
                                     dtrEc.Table, dttDatiLotti) Then Return False

      ' With no lots found, the line keeps lot 0 and its full quantity.
      If dttDatiLotti.Rows.Count = 0 Then Return True

      ' If the first lot alone covers the quantity, only the lot number is set and no new lines
      ' are created.
      If NTSCDec(dttDatiLotti.Rows(0)("lp_esist")) >= NTSCDec(dtrEc("ec_quant")) Then
        'Lotto capiente per lo scarico
        dtrEc("ec_lotto") = NTSCInt(dttDatiLotti.Rows(0)("alo_lotto"))
        dtrEc.AcceptChanges()
        Return True
      End If

      ' nQtaLotto starts as the full line quantity and is reduced by each portion assigned.
      nQtaLotto = NTSCDec(dtrEc("ec_quant"))
      If NTSCDec(dtrEc("ec_colli")) <> 0 Then Me.bModifColliSuQuant = True

      ' Template for the extra lines, copied before the original row is reduced. It therefore
      ' still carries the full quantity, and ec_lotto is 0, as ScaricaLottox_Check requires. Its
      ' ec_salcon is forced to "C".
      dttEc = dtrEc.Table.Clone
      dttEc.Clear()
      dttEc.ImportRow(dtrEc)
      dttEc.Rows(0)("ec_salcon") = "C"
      ' Read here and written back at 69, so the original row keeps its ec_salcon after the
      ' quantity and package edits.
      sSalcon = NTSCStr(dtrEc("ec_salcon"))

      dtrEc("ec_quant") = NTSCDec(dttDatiLotti.Rows(0)("lp_esist"))
      ' Packages follow the quantity only when ec_ump equals ec_unmis and packages were entered.
      ' bInValidazQuant is set around the write.
      If dtrEc("ec_ump").ToString = dtrEc("ec_unmis").ToString And NTSCDec(dtrEc("ec_colli")) <> 0 Then
        Me.bInValidazQuant = True
        dtrEc("ec_colli") = NTSCDec(dttDatiLotti.Rows(0)("lp_esist"))
        Me.bInValidazQuant = False
      End If
      dtrEc("ec_salcon") = sSalcon
      dtrEc("ec_lotto") = NTSCInt(dttDatiLotti.Rows(0)("alo_lotto"))
      dtrEc.AcceptChanges()

      ' Worked example: quantity 10, lots with stock 4, 3 and 2. The original row takes 4, and the
      ' loop adds lines of 3 and 2. At nI = 3 the lots are exhausted, so a last line of 1 keeps
      ' the template's lot 0.
      nQtaLotto = nQtaLotto - NTSCDec(dttDatiLotti.Rows(0)("lp_esist"))

      nI = 0
      Do While nQtaLotto > 0
        nI += 1
        nQtaResiduo = nQtaLotto

        ' Each portion is capped at the quantity still open. Once the lots run out, the whole
        ' remainder goes to one line, so nQtaLotto reaches 0 and the loop ends.
        If nI < dttDatiLotti.Rows.Count Then
          nQtaResiduo = NTSCDec(dttDatiLotti.Rows(nI)("lp_esist"))
          If nQtaResiduo > nQtaLotto Then nQtaResiduo = nQtaLotto
        End If

        ' MAX is computed on the lines' table, so each new line gets the next free ec_riga.
        dttEc.Rows(0)("ec_riga") = NTSCInt(dtrEc.Table.Compute("MAX(ec_riga) + 1", ""))
        ' ImportRow appends a copy at the end of the table, which is why the new row is then read
        ' at index Count - 1.
        dtrEc.Table.ImportRow(dttEc.Rows(0))
        Dim dtrEcNew As DataRow = dtrEc.Table.Rows(dtrEc.Table.Rows.Count - 1)
        If nI < dttDatiLotti.Rows.Count Then dtrEcNew("ec_lotto") = NTSCInt(dttDatiLotti.Rows(nI)("alo_lotto"))
        ' Changes are accepted before and after setting the quantity and packages, so the new row
        ' is left unchanged in row state.
        dtrEcNew.AcceptChanges()
        dtrEcNew("ec_quant") = nQtaResiduo
        If dtrEcNew("ec_ump").ToString = dtrEcNew("ec_unmis").ToString And NTSCDec(dtrEcNew("ec_colli")) <> 0 Then
          Me.bInValidazQuant = True
          dtrEcNew("ec_colli") = nQtaResiduo
          Me.bInValidazQuant = False
        End If
        dtrEcNew.AcceptChanges()
        dtrEcNew = Nothing

        nQtaLotto = nQtaLotto - nQtaResiduo

      Loop

      Return True
    Catch ex As Exception
      ' After the error is reported as an event, the function falls through and returns False.
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    Finally
      Me.bModifColliSuQuant = bModifColliSuQuantOld
      ' The temporary tables are emptied even on failure, and the saved package flag is restored
      ' first.
      dttEc.Clear()
      dttDatiLotti.Clear()
    End Try

  End Function

  ''' <summary>
  ''' Returns True only for a line that needs lot splitting. It must have lot management enabled, no
  ''' lot yet, a non-zero quantity and -1 in xxo_esist or xxo_esist2.
  ''' </summary>
  Public Overridable Function ScaricaLottox_Check(ByRef dtrEc As DataRow) As Boolean
    Dim dttLotto As DataTable
    Try
      If NTSCStr(dtrEc("xxo_geslotti")) = "N" Then Return False
      If NTSCInt(dtrEc("ec_lotto")) <> 0 Then Return False
      If NTSCDec(dtrEc("ec_quant")) = 0 Then Return False
      If NTSCInt(dtrEc("xxo_esist")) <> -1 And NTSCInt(dtrEc("xxo_esist2")) <> -1 Then Return False

      dttLotto = Nothing
      Me.ValidaCodiceArticolo(dtrEc("ec_codart").ToString, "", dttLotto)

      ' When the lookup returns no article row, the line still qualifies.
      If dttLotto.Rows.Count = 0 Then Return True

      ' Articles with unload type "M", or with a non-zero ar_codtagl, are excluded.
      If NTSCStr(dttLotto.Rows(0)("ar_tipscarlotx")) = "M" Then Return False
      If NTSCInt(dttLotto.Rows(0)("ar_codtagl")) <> 0 Then Return False

      Return True
    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try

  End Function

  'nel caso del client di GBO non permetto che vengano usati eventuali scarichi lotto in logistica
  Public Overridable Function ScaricaLottox_CheckLogistica(ByRef dtrEc As DataRow) As Boolean
    ' Applies the same tests as ScaricaLottox_Check except the zero-quantity test, so a line with
    ' quantity 0 can still qualify here.
    Dim dttLotto As DataTable
    Try

      If NTSCStr(dtrEc("xxo_geslotti")) = "N" Then Return False
      If NTSCInt(dtrEc("ec_lotto")) <> 0 Then Return False

      If NTSCInt(dtrEc("xxo_esist")) <> -1 And NTSCInt(dtrEc("xxo_esist2")) <> -1 Then Return False

      dttLotto = Nothing
      Me.ValidaCodiceArticolo(dtrEc("ec_codart").ToString, "", dttLotto)

      If dttLotto.Rows.Count = 0 Then Return True

      If NTSCStr(dttLotto.Rows(0)("ar_tipscarlotx")) = "M" Then Return False
      If NTSCInt(dttLotto.Rows(0)("ar_codtagl")) <> 0 Then Return False

      Return True

    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try

  End Function

#End Region

#Region " Gestione Scheda Trasporto "

  'porta dei controlli per poter usare la scheda di trasporto
  'es: tipo documento compatibile
  Public Overridable Function CheckAperturaSchetrasp() As Boolean
    Dim dttDatiVettSped As New DataTable
    Dim evArg As NTSEventArgs = Nothing

    Try
      ' Documents of type T, U, H, Y and W are rejected outright, with a translated message raised
      ' as an event.
      If NTSCStr(Me.dttEt.Rows(0)("et_tipork")) = "T" Or _
      NTSCStr(Me.dttEt.Rows(0)("et_tipork")) = "U" Or _
      NTSCStr(Me.dttEt.Rows(0)("et_tipork")) = "H" Or _
      NTSCStr(Me.dttEt.Rows(0)("et_tipork")) = "Y" Or _
      NTSCStr(Me.dttEt.Rows(0)("et_tipork")) = "W" Then

        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129042252351215542, "Compilazione della scheda di trasporto non ammessa per questo tipo di documento")))
        Return False
      End If

      If NTSCInt(Me.dttEt.Rows(0)("et_conto")) = 0 Then
        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129042193273865040, "Per utilizzare la scheda di trasporto" & vbCrLf & _
                                                      "valorizzare il conto del documento")))
        Return False
      End If

      ' At least one of the two carriers must be set.
      If NTSCInt(Me.dttEt.Rows(0)("et_vettor")) = 0 And NTSCInt(Me.dttEt.Rows(0)("et_vettor2")) = 0 Then
        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128989610363503535, "Per utilizzare la scheda di trasporto" & vbCrLf & _
                                                      "valorizzare il vettore 1 o il vettore 2 del documento")))
        Return False
      End If

      ' Each carrier that is set must have a supplier code in TABVETT. If the lookup itself fails,
      ' this test is skipped and the check can still pass. dttDatiVettSped is reused for both
      ' carriers.
      If NTSCInt(Me.dttEt.Rows(0)("et_vettor")) <> 0 Then
        If Me.oCldGsre.ValCodiceDb(NTSCStr(Me.dttEt.Rows(0)("et_vettor")), Me.strDittaCorrente, "TABVETT", "N", "", dttDatiVettSped, "", "", "") Then
          If NTSCInt(dttDatiVettSped.Rows(0)("tb_codforn")) = 0 Then
            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129026002167415285, "Per utilizzare la scheda di trasporto" & vbCrLf & _
                                                      "valorizzare il codice fornitore della tabella vettori/spedizionieri del vettore 1 indicato nel documento")))
            Return False
          End If
        End If
      End If

      If NTSCInt(Me.dttEt.Rows(0)("et_vettor2")) <> 0 Then
        If Me.oCldGsre.ValCodiceDb(NTSCStr(Me.dttEt.Rows(0)("et_vettor2")), Me.strDittaCorrente, "TABVETT", "N", "", dttDatiVettSped, "", "", "") Then
          If NTSCInt(dttDatiVettSped.Rows(0)("tb_codforn")) = 0 Then
            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129026008742837478, "Per utilizzare la scheda di trasporto" & vbCrLf & _
                                                      "valorizzare il codice fornitore della tabella vettori/spedizionieri del vettore 2 indicato nel documento")))
            Return False
          End If
        End If
      End If

      Return True

    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try

  End Function

#End Region

#Region " Colonne Unbound "

  'La mai si occupa di renderizzare le colonne !
  Public Overridable Sub AggiungiColonneUnbound(ByRef ds As DataSet)

    Dim dtrEC As DataRow
    Dim dttIva As DataTable

    Try

      ' Columns are added only when missing, so calling this again on the same data set does not
      ' fail on duplicate names.
      With ds.Tables("CORPO").Columns
        If Not .Contains("xxo_prezzo") Then .Add("xxo_prezzo", GetType(System.Decimal))
        If Not .Contains("xxo_prezzoivato") Then .Add("xxo_prezzoivato", GetType(System.Decimal))
        If Not .Contains("xxo_percricarico") Then .Add("xxo_percricarico", GetType(System.Decimal))
        If Not .Contains("xxo_percmargine") Then .Add("xxo_percmargine", GetType(System.Decimal))
        If Not .Contains("xxo_marginevalore") Then .Add("xxo_marginevalore", GetType(System.Decimal))
      End With

      For Each dtrEC In ds.Tables("CORPO").Rows

        With dtrEC
          'prezzo e prezzo ivato
          .Item("xxo_prezzo") = NTSCDec(.Item("ec_prezzo"))
          .Item("xxo_prezzoivato") = .Item("xxo_prezzo")
          .Item("xxo_percricarico") = 0
          .Item("xxo_percmargine") = 0
          .Item("xxo_marginevalore") = 0

          'prezzo ivato
          If NTSCInt(.Item("ec_codiva")) <> 0 Then
            dttIva = New DataTable
            If Me.oCldGsre.ValCodiceDb(NTSCStr(.Item("ec_codiva")), Me.strDittaCorrente, "TABCIVA", "N", "", dttIva, "", "", "") Then
              If NTSCDec(dttIva.Rows(0)("tb_aliq")) <> 0 Then
                ' Example: price 100 and rate 22 give 100 + 100 * 22 / 100 = 122, rounded by
                ' ArrDbl to the decimals given by TrovaNdec(0).
                .Item("xxo_prezzoivato") = ArrDbl(NTSCDec(.Item("ec_prezzo")) + _
                                                                        (NTSCDec(.Item("ec_prezzo")) * NTSCDec(dttIva.Rows(0)("tb_aliq")) / 100), Me.oCldGsre.TrovaNdec(0))
              End If
            End If
          End If

          ' Every row uses the document date from the first row of TESTA for the list-price
          ' lookup.
          Me.CalcolaMargineRicarico(dtrEC, NTSCDate(ds.Tables("TESTA").Rows(0).Item("et_datcom")))
        End With

      Next

      ' Accepting changes keeps the computed columns from leaving the lines marked as modified.
      ds.Tables("CORPO").AcceptChanges()

    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try

  End Sub

  'metodo che calcola il margine e il ricarico sulla singola riga 
  Public Overridable Sub CalcolaMargineRicarico(ByVal dtrRow As DataRow, ByVal dtDataDoc As DateTime)
    Dim nPrzListin As Decimal
    Dim nPrzMedio As Decimal
    Try
      With dtrRow
        'controllo che io abbia la quantita' non a zero..
        If NTSCDec(.Item("ec_quant")) = 0 Then
          .Item("xxo_percricarico") = 0
          .Item("xxo_percmargine") = 0
          .Item("xxo_marginevalore") = 0
          Exit Try
        End If

        ' The reference price comes from the list set in nListinoCalcoloRicaricoMargine, for the
        ' document date, quantity, phase and unit.
        nPrzListin = Me.oCldGsre.RitornaPrezzoPerCalcoloRic_Marg(Me.strDittaCorrente, NTSCStr(.Item("ec_codart")), 0, 0, Me.nListinoCalcoloRicaricoMargine, 0, 0, _
                                                                   dtDataDoc.ToShortDateString, NTSCDec(.Item("ec_quant")), NTSCInt(.Item("ec_fase")), _
                                                                   NTSCStr(.Item("ec_ump")))
        ' Average unit price is the line value divided by the quantity. For example, value 50 and
        ' quantity 5 give 10.
        nPrzMedio = NTSCDec(.Item("ec_valore")) / NTSCDec(.Item("ec_quant"))

        'C'e' per caso qualche divisione per 0 ?????
        If nPrzListin <> 0 Then .Item("xxo_percricarico") = ((nPrzMedio - nPrzListin) / nPrzListin) * 100
        If nPrzMedio <> 0 Then .Item("xxo_percmargine") = ((nPrzMedio - nPrzListin) / nPrzMedio) * 100
        ' With bMargineValoreUnitario set, the margin value is per unit (10 - 8 = 2). Otherwise it
        ' is for the whole line (50 - 8 * 5 = 10).
        If Me.bMargineValoreUnitario Then
          .Item("xxo_marginevalore") = nPrzMedio - nPrzListin
        Else
          .Item("xxo_marginevalore") = NTSCDec(.Item("ec_valore")) - (nPrzListin * NTSCDec(.Item("ec_quant")))
        End If
      End With

      Exit Sub
    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try
  End Sub

#End Region

End Class
