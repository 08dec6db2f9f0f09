Imports System.Math
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLD__BASE
Imports SytaVan.CLE__BASE
Imports SytaVan.COMBO
Imports SytaVan.GRID
Imports SytaVan.TAG
Imports SytaVan.ERR__MSG
Imports System.Data.OleDb

Partial Public Class CLEREGSRE
  Inherits CLERECORE

  'CLD
  'Variabili modifiche x Green POWER Energy
  'dataset usato nel cambio prezzo del cambio articolo
  'DataTable usate per salvare le promozioni, cataloghi da cui poi poter ricavare gli sconti utilizzando param. di pers.

  Public Overridable Function CompilaGrigla(ByVal dtrRow As DataRow, ByRef dsOut As DataSet) As Boolean
    Dim dtrResult() As DataRow
    Dim dttCritRetail As New DataTable
    Dim dttArteContraente As New DataTable
    Dim l As Integer
    Dim P As Integer
    Dim arrCat() As String
    Dim strCodCat As String
    Dim strLista As String
    Dim strWhere As String
    Dim err As Exception
    Dim strStatement As String
    Dim arrCaratteri() As Char

    Try

      'Se l'articolo non è specificato non estraggo dati
      'Devo leggere i parametri di personalizzazzione che compaiono in tutti i sostituti
      If Not LeggiPers("RetailStatAltriNegozi", dttCritRetail) Then Return False
      If NTSCStr(dtrRow("ec_codart")).Trim = "" Then Return False

      'estraggo sconti specifici per articolo
      If Not oCldGsre.CompilaGriglia(strDittaCorrente, dttET.Rows(0), dtrRow, NTSCInt(dttPC.Rows(0).Item("tb_codrere")), CBool(dttCritRetail.Rows(0)("val")), dsOut) Then Return False
      'Compatto la griglia, in modo da aggrupre alcuni record
      dtrResult = dsOut.Tables("SCON").Select("so_conto <> 0 AND so_codart = ' ' AND so_clscan = 0 AND so_clscar = 0")
      ' Each filter below sets a different conto/codart/clscan/clscar pattern to a one-letter
      ' kind. Rows that match none keep their xx_tipo as it was.
      For l = 0 To dtrResult.Length - 1
        dtrResult(l).Item("xx_tipo") = "C"
      Next
      dtrResult = dsOut.Tables("SCON").Select("so_conto = 0 AND so_codart <> ' ' AND so_clscan = 0 AND so_clscar = 0")
      For l = 0 To dtrResult.Length - 1
        dtrResult(l).Item("xx_tipo") = "A"
      Next
      dtrResult = dsOut.Tables("SCON").Select("so_conto <> 0 AND so_codart = ' ' AND so_clscan = 0 AND so_clscar <> 0")
      For l = 0 To dtrResult.Length - 1
        dtrResult(l).Item("xx_tipo") = "X"
      Next
      dtrResult = dsOut.Tables("SCON").Select("so_conto = 0 AND so_codart <> ' ' AND so_clscan <> 0 AND so_clscar = 0")
      For l = 0 To dtrResult.Length - 1
        dtrResult(l).Item("xx_tipo") = "K"
      Next
      dtrResult = dsOut.Tables("SCON").Select("so_conto <> 0 AND so_codart <> ' ' AND so_clscan = 0 AND so_clscar = 0")
      For l = 0 To dtrResult.Length - 1
        dtrResult(l).Item("xx_tipo") = "S"
      Next
      dtrResult = dsOut.Tables("SCON").Select("so_conto = 0 AND so_codart = ' ' AND so_clscan <> 0 AND so_clscar <> 0")
      For l = 0 To dtrResult.Length - 1
        dtrResult(l).Item("xx_tipo") = "J"
      Next

      'Se il contraente utilizza la modalità di green power, elimino le liste non legate all'archivio lisste che contengono
      'l'articolo e aggancio in una table le promozioni legate alla linea di prodotto dell'articolo
      If bModGPE Then
        strStatement = NTSCStr(dtrRow("ec_codart"))
        Call ValidaCodiceArticolo(strStatement, "", dttArteContraente)
        If dttArteContraente.Rows.Count = 0 Then Return False

        strCodCat = ""
        ' dttCritRetail is reused here; the RetailStatAltriNegozi value was already read above,
        ' and this call refills the table with the lists that contain the item.
        If Not CType(oCldGsre, CLDRECORE).ListeSelezionateContenentiArticolo(strDittaCorrente, strStatement, dttCritRetail) Then Return False
        For l = 0 To dttCritRetail.Rows.Count - 1
          strCodCat = strCodCat & NTSCStr(dttCritRetail.Rows(l)("tb_codlsar")) & ", "
        Next

        strWhere = "tb_fltutti = 'S' OR tb_codart = " & CStrSQL(strStatement)
        ' Every code was appended with ", ", so the last two characters are cut: "L1, L2, "
        ' becomes "L1, L2". With no lists found, the IN clause is left out.
        If strCodCat.Length > 0 Then strWhere = strWhere & " OR tb_codlsar IN (" & strCodCat.Remove(strCodCat.Length - 2) & ")"
        strWhere = "(" & strWhere & ") AND (tb_gruppo = 0 OR tb_gruppo = " & CStr(NTSCInt(dttArteContraente.Rows(0).Item("ar_gruppo"))) &
                   ") AND (tb_sotgru = 0 OR tb_sotgru = " & CStr(NTSCInt(dttArteContraente.Rows(0).Item("ar_sotgru"))) &
                   ") AND (tb_codcfam IS NULL OR tb_codcfam = " & CStrSQL(dttArteContraente.Rows(0).Item("ar_famprod")) & ")"

        dtrResult = dttPromo.Select(strWhere)

        ' dttCritRetail is reused once more, now only for its TABREPR structure. Clone copies
        ' the columns without rows, and the matching promotions are imported one by one.
        Call oCldGsre.GetTableStructure("TABREPR", False, dttCritRetail)
        dttCritRetail.TableName = "PROM"
        dsOut.Tables.Add(dttCritRetail.Clone)

        For l = 0 To dtrResult.Length - 1
          dsOut.Tables("PROM").ImportRow(dtrResult(l))
        Next
      End If

      'se personalizzato rimuovo i listini senza prezzo
      If LeggiPers("RetailListiniNoPrezzi", dttCritRetail) Then
        ' Commas and semicolons are both accepted as separators: "1, 3;5" gives the entries "1",
        ' " 3" and "5".
        strLista = NTSCStr(dttCritRetail.Rows(0)("val")).Replace(",", ";")
        arrCaratteri = New Char() {";"c}
        arrCat = strLista.Split(arrCaratteri)
        ' Iterate backwards because Delete() can drop a row from the collection at once, which
        ' would shift the indexes of rows not yet checked.
        For l = dsOut.Tables("LIST").Rows.Count - 1 To 0 Step -1
          For P = 0 To arrCat.Length - 1
            ' Blank entries (e.g. from "1,,3" or a trailing separator) are skipped. Each entry
            ' is compared as an integer with lc_listino, and a row is deleted on its first
            ' match.
            If arrCat(P).Trim <> "" And NTSCInt(arrCat(P).Trim) = NTSCInt(dsOut.Tables("LIST").Rows(l).Item("lc_listino")) Then
              dsOut.Tables("LIST").Rows(l).Delete()
              Exit For
            End If
          Next P
        Next l
        ' Commits the deletions so rows marked Deleted do not stay in LIST when the dataset is
        ' shared below.
        dsOut.Tables("LIST").AcceptChanges()
      End If

      'nel caso del cambiamento articolo, aggiorno il dataset condiviso solo qui (è già stato fatto nella compilagriglia del padre)

      dsSharedArti = dsOut
      Call AggiornaFasciaPrezzoSconti(dtrRow)


      Return True
    Catch err
      ' After either branch the function ends without a Return and gives back False.
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(err, Me, , oApp.InfoError))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(err, Me, , oApp.InfoError)))
      End If
    End Try
  End Function

  Public Overridable Function AggiornaFasciaPrezzoSconti(ByVal dtrRow As DataRow) As Boolean
    Dim arrSconto() As DataRow
    Dim intIndexDaEvidenz As Integer
    Dim intProgrDaEvidenz As Integer
    Dim intListinoArti As Integer
    Dim strTipoval As String = ""
    Dim sqlWhere As String
    Dim intLetture As Integer
    Dim dtDaData As DateTime
    Dim dtAData As DateTime
    Dim dDaQuant As Decimal
    Dim dAquant As Decimal
    Dim err As Exception
    Try
      'non ci sono dati suniscono, esco
      If dsSharedArti Is Nothing Or Not bInDettaglioArticolo Or dttArti.Rows.Count = 0 Then Return True


      If bModGPE Then
        ' In green power mode -1 is passed as the promotion code instead of the line's
        ' ec_codtpro.
        intIndexDaEvidenz = -1
      Else
        intIndexDaEvidenz = NTSCInt(dtrRow("ec_codtpro"))
      End If
      ' A zero promotion list falls back to the price list in the document header.
      If NTSCInt(dtrRow("xxo_listpromo")) = 0 Then
        intListinoArti = NTSCInt(dttET.Rows(0).Item("et_listino"))
      Else
        intListinoArti = NTSCInt(dtrRow("xxo_listpromo"))
      End If
      Dim obj As NTSCondCommerciali
      obj = IstanziaNTSCondCommerciali()

      obj.bCalcolaPrezzo = True
      obj.bCalcolaSconti = True

      With obj
        .Input.strDitta = strDittaCorrente
        .Input.strCodart = NTSCStr(dtrRow("ec_codart"))
        .Input.lConto = NTSCInt(dttET.Rows(0).Item("et_conto"))
        .Input.lDestdiv = NTSCInt(dttET.Rows(0).Item("et_coddest"))
        .Input.nListino = intListinoArti
        .Input.bGestionePrezzi = bGestionePrezzi
        .Input.strUnmis = NTSCStr(dtrRow("ec_unmis"))
        .Input.strUmp = NTSCStr(dtrRow("ec_ump"))
        .Input.nFase = NTSCInt(dtrRow("ec_fase"))
        .Input.strTipoval = "P"
        .Input.bConspromo = True
        .Input.nCodpromo = intIndexDaEvidenz
        If bModGPE Then .Input.bRetail = True
        .Input.dtDatdoc = NTSCDate(dttET.Rows(0).Item("et_datcom"))
        .Input.bPrezziPerUnmis = NTSCStr(dtrRow("ec_umprz")) = "S"
        .Input.bConsideraPrezziUnmis = True
        .Input.dQuant = NTSCDec(dtrRow("ec_quant"))
        .Input.dColli = NTSCDec(dtrRow("ec_colli"))
        .Input.nClscar = NTSCInt(dttArti.Rows(0).Item("ar_clascon"))
        .Input.nClscan = nClscan
      End With


      'effettuo la chiamata allo standard
      oCleComm.CercaCondCommerciali(obj)
      ' The progressive of the price row actually applied. The LIST row with the same lc_progr
      ' is the one highlighted.
      intProgrDaEvidenz = obj.OutputPrezzo.lProgr

      'per evidenziare il prezzo devo usare lo standard (un solo sconto a moneta, deve prendere l'esatto scaglione suppondendo sia ordinato ecc)
      'x prendere esattamente sia la cui riga deve essere evidenziata esatteamente la stessa che ho ricevuto in output dalla condizione
      'sommaeria prezzo
      With obj
        dtDaData = .OutputSconti.dtDaData
        dtAData = .OutputSconti.dtAData
        dDaQuant = .OutputSconti.dDaQuant
        dAquant = .OutputSconti.dAquant
        strTipoval = .OutputSconti.strTipoval
      End With

      'la deve evidenziare, aggiorno il dataset condivise indicandolo, cosi sfrutto i bind dei cldcore
      For intLetture = 0 To dsSharedArti.Tables("LIST").Rows.Count - 1
        ' Every row is rewritten, so a highlight from an earlier item does not stay.
        If intProgrDaEvidenz = NTSCInt(dsSharedArti.Tables("LIST").Rows(intLetture).Item("lc_progr")) Then
          dsSharedArti.Tables("LIST").Rows(intLetture).Item("xx_colorl") = "S"
        Else
          dsSharedArti.Tables("LIST").Rows(intLetture).Item("xx_colorl") = "N"
        End If
      Next

      If strTipoval.Trim <> "" Then 'Se non si può estrarre più la colonna del tipo valore è perchè la personalizzazione è stata disattivata
        sqlWhere = ""
        ' Maps the discount value type returned by the search to the xx_tipo set in
        ' CompilaGrigla.
        Select Case strTipoval
          Case "A"
            sqlWhere = "xx_tipo = 'S' "
          Case "B"
            sqlWhere = "xx_tipo = 'K' "
          Case "C"
            sqlWhere = "xx_tipo = 'X' "
          Case "D"
            sqlWhere = "xx_tipo = 'J' "
          Case "E"
            sqlWhere = "xx_tipo = 'A' "
          Case "F"
            sqlWhere = "xx_tipo = 'C' "
        End Select

        ' Only the discount band with the same dates and quantity range as the applied one is
        ' highlighted.
        If sqlWhere <> "" Then sqlWhere = sqlWhere & " AND so_datagg = " & CDataSQL(dtDaData) & _
                                          " AND so_datscad = " & CDataSQL(dtAData) & _
                                          " AND so_daquant = " & CDblSQL(dDaQuant) & _
                                          " AND so_aquant = " & CDblSQL(dAquant)

        'riga colorate
        For intLetture = 0 To dsSharedArti.Tables("SCON").Rows.Count - 1
          dsSharedArti.Tables("SCON").Rows(intLetture).Item("xx_colors") = "N"
        Next
        arrSconto = dsSharedArti.Tables("SCON").Select(sqlWhere)
        For intLetture = 0 To arrSconto.Length - 1
          arrSconto(intLetture).Item("xx_colors") = "S"
        Next intLetture
      End If

      Return True

    Catch err
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(err, Me, , oApp.InfoError))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(err, Me, , oApp.InfoError)))
      End If
    End Try
  End Function
End Class
