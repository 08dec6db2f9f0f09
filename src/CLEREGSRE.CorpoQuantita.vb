' Column-change validators for detail rows, one per column: each receives the
' DataColumnChangeEventArgs of a pending edit and either accepts it, rewrites e.ProposedValue, or
' puts back the row's current value after sending a message through ThrowRemoteEvent. Some
' handlers also fill companion xxo_ columns with lookup descriptions. The phase and location
' checks read the article record already held in dttArti. bInValidazQuant is shared state:
' BeforeColUpdate_CORPO_ec_quant raises it while rescaling kit child rows so that
' BeforeColUpdate_CORPO_ec_colli lets those writes through. Every handler ends with the same
' catch, which rethrows as NTSException or reports through a remote event depending on
' GestErrorCallThrow.
Partial Public Class CLEREGSRE
  Inherits CLERECORE

#Region "BeforeColUpdate"
#Region "Corpo"

  ''' <summary>
  ''' Needs an article. If its ar_gesfasi is "S", a non-zero phase must exist in ARTFASI for that
  ''' article. If it is "N", only zero is allowed. Any other ar_gesfasi value accepts the proposal
  ''' unchecked.
  ''' </summary>
  Public Overridable Function BeforeColUpdate_CORPO_ec_fase(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
    Dim strErrors As String = "", dttFasi As DataTable
    Try
      ' On a blank article, a non-zero phase is forced to zero here. A zero phase still fails the
      ' next test, which puts back the current value; both cases return False.
      If NTSCStr(e.Row("ec_codart")).Trim = "" And NTSCInt(e.ProposedValue) <> 0 Then
        e.ProposedValue = 0
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222095468750, "Indicare l'articolo prima di inserire la fase")))
        Return False
      End If
      If NTSCStr(e.Row("ec_codart")).Trim = "" Then
        e.ProposedValue = e.Row("ec_fase")
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128740036361809000, "Codice Articolo inserito non presente in archivio")))
        Return False
      End If
      ' dttArti is read as the current article's record, so an empty table means the article was
      ' not found.
      If dttArti.Rows.Count = 0 Then
        e.ProposedValue = e.Row("ec_fase")
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128740036377253000, "Codice Articolo inserito non presente in archivio")))
        Return False
      End If
      Dim strArtiGesFasi As String = dttArti.Rows(0).Item("ar_gesfasi").ToString()
      If strArtiGesFasi = "S" Then
        If NTSCInt(e.ProposedValue) = 0 Then
          ' Unlike the other rejections, this branch does not return False: the old phase is put
          ' back and the method goes on to Return True.
          ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222095781250, "L'articolo è gestito per fasi e pertanto deve essere indicato un codice fase valido.")))
          e.ProposedValue = e.Row("ec_fase")
        Else
          dttFasi = Nothing
          ' The article code is passed as the extra key. The text left in strErrors after a
          ' successful lookup becomes the phase description.
          If oCldGsre.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ARTFASI", "N", strErrors, dttFasi, e.Row("ec_codart").ToString) = False Then
            e.ProposedValue = e.Row("ec_fase")
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222095937500, "Codice Fase inserita non presente in archivio per l'articolo '|" & e.Row("ec_codart").ToString & "|'")))
            Return False
          Else
            e.Row("xxo_fase") = strErrors
          End If
        End If
      ElseIf strArtiGesFasi = "N" Then
        If NTSCInt(e.ProposedValue) <> 0 Then
          ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222096093750, "L'articolo non è gestito per fasi e pertanto non può essere indicato un codice fase.")))
          e.ProposedValue = 0
          Return False
        End If
      End If
      Return True
    Catch ex As Exception
      If GestErrorCallThrow() = True Then
        Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try

  End Function

  ''' <summary>
  ''' When xxo_gift is "S", the unit is replaced by the article's own ar_unmis, ignoring what was
  ''' typed. A blank article turns the unit into a single space and rejects the edit.
  ''' </summary>
  Public Overridable Function BeforeColUpdate_CORPO_ec_unmis(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
    Dim dttArtiLocal As DataTable
    Dim strMsgError As String
    Dim bUmPrz As Boolean
    Try
      If NTSCStr(e.Row("xxo_gift")) = "S" Then
        dttArtiLocal = Nothing
        strMsgError = ""
        ValidaCodiceArticolo(NTSCStr(e.Row("ec_codart")), strMsgError, dttArtiLocal)
        ' Reads the first row of the lookup result, so it relies on ValidaCodiceArticolo returning
        ' the article.
        e.ProposedValue = dttArtiLocal.Rows(0).Item("ar_unmis")
      End If
      If e.Row.Item("ec_codart").ToString = "" Then
        e.ProposedValue = " "
        Return False
      End If
      ' The Boolean result for this article and proposed unit is stored as the "S"/"N" flag in
      ' ec_umprz.
      bUmPrz = oCleComm.GestioneUMPrezzo(bGestionePrezzi, "BSVEBOLL", "A", False, e.Row.Item("ec_codart").ToString, e.ProposedValue.ToString, strDittaCorrente)
      If (bUmPrz) Then
        e.Row.Item("ec_umprz") = "S"
      Else
        e.Row.Item("ec_umprz") = "N"
      End If
      Return True
    Catch ex As Exception
      If GestErrorCallThrow() = True Then
        Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try
    ' Reached only when the catch reports the error instead of throwing.
    Return False
  End Function

  Public Overridable Function BeforeColUpdate_CORPO_ec_colli(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
    Try
      ' Raised by the ec_quant handler while it writes scaled ec_colli on kit child rows, so those
      ' values skip the gift, blank-article and sign rules below.
      If bInValidazQuant Then
        Return True
      End If
      ' Any xxo_gift other than "N", including a blank one, forces one package.
      If NTSCStr(e.Row("xxo_gift")) <> "N" Then
        e.ProposedValue = 1
      End If
      ' With VB precedence And binds before Or: a blank article always zeroes the value, while a
      ' blank unit zeroes only a non-zero proposal.
      If e.Row.Item("ec_codart").ToString.Trim = "" Or e.Row.Item("ec_unmis").ToString = "" And NTSCDec(e.ProposedValue.ToString) <> 0 Then
        e.ProposedValue = 0
      End If
      ' For xxo_reso "R" or "D" quantities are kept negative: 5 becomes -5, while -5 and 0 pass
      ' unchanged.
      If (NTSCStr(e.Row("xxo_reso")) = "R" OrElse NTSCStr(e.Row("xxo_reso")) = "D") Then
        If NTSCDec(e.ProposedValue) > 0 Then
          e.ProposedValue = NTSCDec(e.ProposedValue) * -1
        End If
      End If
      Return True
    Catch ex As Exception
      If GestErrorCallThrow() = True Then
        Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try
    Return False
  End Function

  Public Overridable Function BeforeColUpdate_CORPO_ec_quant(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
    Dim dAdeg As Decimal, dr As DataRow, dbrKitFigli() As DataRow, i As Integer
    Dim devNess As NTSEventArgs
    Try
      If NTSCStr(e.Row("xxo_gift")) <> "N" Then
        e.ProposedValue = 1
      End If
      ' A subtotal row is recognised by article "D" plus the translated word as description.
      ' Changing its quantity to non-zero asks for confirmation, and a "NO" reply resets it to
      ' zero.
      If NTSCStr(e.Row("ec_codart")) = "D" And NTSCStr(e.Row("ec_descr")).ToLower = oApp.Tr(Me, 129410298265558035, "subtotale") Then
        If NTSCDec(e.ProposedValue) <> 0 Then
          devNess = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129410298538368789, "Si sta cambiando la quantità su una riga di Subtotale, si è davvero sicuri di voler continuare?"))
          ThrowRemoteEvent(devNess)
          ' The answer is read back from RetValue, which the event's receiver fills.
          If devNess.RetValue = "NO" Then
            e.ProposedValue = 0
          End If
        End If
      End If
      If (NTSCStr(e.Row("xxo_reso")) = "R" OrElse NTSCStr(e.Row("xxo_reso")) = "D") Then
        If NTSCDec(e.ProposedValue) > 0 Then
          e.ProposedValue = NTSCDec(e.ProposedValue) * -1
        End If
      End If
      ' For a kit parent (ec_flkit "A" or "S"), children are rescaled by the ratio old/new.
      ' ec_quant still holds the old value because the change is not committed yet. The sign flip
      ' has already run, so the final value is used. Example: parent 2 to 6 gives dAdeg 1/3, and a
      ' child of 4 becomes 12.
      If bAggiornaQtaFigliKitDaPadre AndAlso (e.Row.Item("ec_flkit").ToString = "A" OrElse e.Row.Item("ec_flkit").ToString = "S") Then
        dAdeg = 0
        ' If either quantity is zero, dAdeg stays zero and children are left untouched, which also
        ' avoids dividing by zero.
        If NTSCDec(e.Row("ec_quant")) <> 0 AndAlso NTSCDec(e.ProposedValue) <> 0 Then
          dAdeg = NTSCDec(e.Row("ec_quant")) / NTSCDec(e.ProposedValue)
        End If
        If dAdeg <> 0 Then
          'Ciclo sulle righe figlie del kit
          dbrKitFigli = dttEc.Select("xxo_gestmatr = 'N' AND xxo_geslotti = 'N' " & _
                " AND ec_flkit IN ('B', 'T') " & _
                " AND ec_ktriga = " & NTSCInt(e.Row("ec_riga")))
          For i = 0 To dbrKitFigli.Length - 1
            dr = dbrKitFigli(i)
            ' Child values are passed through ArrDbl with oApp.NDecQta decimals.
            dr.Item("ec_quant") = ArrDbl(NTSCDec(dr.Item("ec_quant")) / dAdeg, oApp.NDecQta)
            If NTSCDec(dr.Item("ec_colli")) <> 0 Then
              ' The flag is held only around the ec_colli write, so the colli handler accepts the
              ' scaled figure instead of forcing 1, zero or a sign.
              bInValidazQuant = True
              dr.Item("ec_colli") = ArrDbl(NTSCDec(dr.Item("ec_colli")) / dAdeg, oApp.NDecQta)
              bInValidazQuant = False
            End If
          Next
        End If
      End If
      Return True
    Catch ex As Exception
      If GestErrorCallThrow() = True Then
        Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try
  End Function

  ''' <summary>
  ''' Zero clears the VAT description. Otherwise the code must exist through GetTabcivaRow: if it is
  ''' missing, the old code is put back but True is still returned; if it is found, tb_desciva fills
  ''' xxo_codiva.
  ''' </summary>
  Public Overridable Function BeforeColUpdate_CORPO_ec_codiva(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
    Dim dRow1 As DataRow
    Try
      If NTSCInt(e.ProposedValue) = 0 Then
        e.Row("xxo_codiva") = ""
      Else
        dRow1 = GetTabcivaRow(NTSCInt(e.ProposedValue))
        If dRow1 Is Nothing Then
          ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127989790294843750, "Codice IVA |" & NTSCStr(e.ProposedValue) & "| non corretto")))
          e.ProposedValue = e.Row("ec_codiva")
        Else
          e.Row("xxo_codiva") = NTSCStr(dRow1("tb_desciva"))
        End If
      End If
      Return True
    Catch ex As Exception
      If GestErrorCallThrow() = True Then
        Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Zero clears the description, the linked account and its description. A known code copies
  ''' tb_descove and its tb_concova account; an unknown one puts back the previous code.
  ''' </summary>
  Public Overridable Function BeforeColUpdate_CORPO_ec_controp(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
    Dim strErrors As String = "", dRow1 As DataRow, dttFasi As DataTable
    Try
      If NTSCInt(e.ProposedValue) = 0 Then
        e.Row("xxo_controp") = ""
        e.Row("ec_contocontr") = 0
        e.Row("xxo_contocon") = ""
      Else
        dRow1 = GetTabcoveRow(NTSCInt(e.ProposedValue))
        If dRow1 Is Nothing Then
          ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127989790576250000, "Codice contropartita vendite/acquisti |" & NTSCInt(e.ProposedValue) & "| non corretta")))
          e.ProposedValue = e.Row("ec_controp")
        Else
          e.Row("xxo_controp") = NTSCStr(dRow1("tb_descove"))
          e.Row("ec_contocontr") = NTSCInt(dRow1("tb_concova"))
          If NTSCInt(e.Row("ec_contocontr")) <> 0 Then
            dttFasi = Nothing
            ' The account is looked up in ANAGCA only for its description text. The Boolean result
            ' is not checked, so xxo_contocon gets whatever strErrors holds.
            oCldGsre.ValCodiceDb(NTSCStr(e.Row("ec_contocontr")), strDittaCorrente, "ANAGCA", "N", strErrors, dttFasi)
            e.Row("xxo_contocon") = strErrors
          End If
        End If
      End If
      Return True
    Catch ex As Exception
      If GestErrorCallThrow() = True Then
        Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Needs an article. An empty proposal becomes a single space and is accepted before the
  ''' article's ar_gesubic setting is consulted.
  ''' </summary>
  Public Overridable Function BeforeColUpdate_CORPO_ec_ubicaz(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
    Dim strGesUbic As String
    Try
      If NTSCStr(e.Row("ec_codart")).Trim = "" Then
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222096250000, "Indicare l'articolo prima di inserire l'ubicazione.")))
        e.ProposedValue = e.Row("ec_ubicaz")
        Return False
      End If
      If e.ProposedValue.ToString = "" Then
        e.ProposedValue = " "
        Return True
      End If
      strGesUbic = dttArti.Rows(0).Item("ar_gesubic").ToString()
      If strGesUbic = "S" Then
        If Not bModRME Then
          ' With ar_gesubic "S", blank text or a run of twelve dashes counts as no location. This
          ' check is skipped when bModRME is set.
          If e.ProposedValue.ToString.Trim = "" Or e.ProposedValue.ToString = "".PadRight(12, "-"c) Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222096562500, "L'articolo è gestito per ubicazioni e pertanto deve essere indicato un'ubicazione valida.")))
            e.ProposedValue = e.Row("ec_ubicaz")
            Return False
          End If
        End If
      ElseIf strGesUbic = "N" Then
        ' With ar_gesubic "N", any non-blank location is refused and the old one put back.
        If Not e.ProposedValue.ToString.Trim = "" Then
          ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222096718750, "L'articolo non è gestito per ubicazioni e pertanto non può essere indicato un'ubicazione.")))
          e.ProposedValue = e.Row("ec_ubicaz")
          Return False
        End If
      End If
      Return True
    Catch ex As Exception
      If GestErrorCallThrow() = True Then
        Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try
  End Function

  ''' <summary>
  ''' Follows the same pattern as the VAT code: zero clears xxo_codcena, and an unknown centre puts
  ''' back the old value while still returning True. A known one fills xxo_codcena from tb_descena
  ''' via GetTabcenaRow.
  ''' </summary>
  Public Overridable Function BeforeColUpdate_CORPO_ec_codcena(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
    Dim dRow1 As DataRow
    Try
      If NTSCInt(e.ProposedValue) = 0 Then
        e.Row("xxo_codcena") = ""
      Else
        dRow1 = GetTabcenaRow(NTSCInt(e.ProposedValue))
        If dRow1 Is Nothing Then
          ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127989790955781250, "Codice centro |" & NTSCInt(e.ProposedValue) & "| non corretto")))
          e.ProposedValue = e.Row("ec_codcena")
        Else
          e.Row("xxo_codcena") = NTSCStr(dRow1("tb_descena"))
        End If
      End If
      Return True
    Catch ex As Exception
      If GestErrorCallThrow() = True Then
        Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try
    Return False
  End Function
#End Region
#End Region

End Class
