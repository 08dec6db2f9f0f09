' Creates a new empty retail receipt and fills in its header defaults. It also connects to
' external entities for the credit-limit and unpaid-invoice check and for promotion events.
' NuovaComanda rebuilds the DataSet from the TESTCOM, MOVCOM and REPRATRESI structures, adds one
' header row, and calls CompilaTestata. CompilaTestata fills that row from personalization
' settings, numbering and store data. CheckFidoInsol hands the body table to a dynamically loaded
' entity and relays that entity's events through GestisciEventiEntityDcst. Each method reports
' exceptions through GestError, rethrowing them or raising them as a remote event depending on
' GestErrorCallThrow.
Imports SytaVan.CLN__STD
Imports SytaVan.CLN__STR
Imports SytaVan.CLE__APP
Imports System.Math
Imports System.Xml.XPath
Imports System.Data.SqlClient
Imports SytaVan.CLEREGSRE
Imports TipoDecGdoc = SytaVan.CLEREGSRE.TipoDecoderGestiti
Imports SytaVan.CLNSERV

Partial Public Class CLEREGSRE
    Inherits CLERECORE

#Region " Gestione Fido Insoluti "

    ''' <summary>
    ''' Checks credit limit and unpaid items for customer lConto against the current header, and
    ''' puts the outcome in bBloccaCli. The generic customer is never checked. The function returns
    ''' False when Esegui fails, and also when an exception is reported without being rethrown,
    ''' because the Function's default value is then returned.
    ''' </summary>
    Public Overridable Function CheckFidoInsol(ByVal bDopo As Boolean, ByVal lConto As Integer, ByRef dttEt As DataTable, ByRef bBloccaCli As Boolean) As Boolean
        Dim oDcst As New CLE__DCST
        Dim oEntityDcst As CLECGDCST = Nothing
        Try

            If lConto = lClienteGenerico Then
                bBloccaCli = False
                Return True
            End If

            Dim bBlocca As Boolean
            ' With bDopo False the check runs in blocking mode; with bDopo True it only reports.
            bBlocca = Not bDopo

            Dim nEscomp As Integer
            ' The fiscal year is derived from the header date et_datcom and returned through
            ' nEscomp.
            oCldGsre.EscompFromDate(strDittaCorrente, NTSCDate(dttEt.Rows(0).Item("et_datcom")), nEscomp, Nothing)
            ' The body column is renamed to the name the entity reads. The Finally block renames
            ' it back, so dttEc keeps ec_numcom even when the check fails partway.
            dttEc.Columns("ec_numcom").ColumnName = "ec_numdoc"
            With oDcst
                .lConto = lConto
                .nEscomp = nEscomp
                .strData = NTSCDate(dttEt.Rows(0).Item("et_datcom")).ToShortDateString
                .bControllaFido = True
                .bControllaInsoluti = True
                .bStatPagamenti = True
                .dttMmtrans = dttEc
                ' The amount being checked today is the header total et_totdoc.
                .dImpOdierno = NTSCDec(dttEt.Rows(0).Item("et_totdoc"))
                ' bOpendoc is True when an existing document is being edited rather than a new
                ' one.
                .bOpendoc = (bNew = False)
                .strTipork = dttEt.Rows(0)("et_tipork").ToString
                .nAnno = NTSCInt(dttEt.Rows(0)("et_anno"))
                .strSerie = dttEt.Rows(0)("et_serie").ToString
                .lNumdoc = NTSCInt(dttEt.Rows(0)("et_numcom"))
                .bBlocca = bBlocca
                .bVisForm = False
                .bVismess = True
            End With
            Dim strErr As String = ""
            Dim objEntity As Object = Nothing
            ' The entity is loaded by name from the BEMGDOCU library at run time; a load failure
            ' becomes an NTSException handled by the Catch below.
            If Not NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BEMGDOCU", "BECGDCST", objEntity, strErr, False, "", "") Then
                Throw New NTSException(oApp.Tr(Me, 130589616861812324, "ERRORE in fase di creazione Entity:" & vbCrLf & "|" & strErr & "|"))
            End If
            oEntityDcst = CType(objEntity, CLECGDCST)
            ' The handler is attached before Init and Esegui so that messages raised during the
            ' check reach this object's listeners. The Finally block detaches it.
            AddHandler oEntityDcst.RemoteEvent, AddressOf GestisciEventiEntityDcst

            ' When Init fails, the method returns True and bBloccaCli is left as the caller passed
            ' it.
            If Not oEntityDcst.Init(oApp, oScript, oCleComm, "", False, "", "") Then
                Return True
            End If

            oEntityDcst.oDcst = oDcst

            If Not oEntityDcst.Esegui(strDittaCorrente) Then
                Return False
            End If

            ' The result is read back from the same oDcst instance that was assigned to the
            ' entity.
            bBloccaCli = oDcst.bClienteBloccatoOut

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally

            ' The Contains test makes the restore do nothing when the rename never happened.
            If dttEc.Columns.Contains("ec_numdoc") Then dttEc.Columns("ec_numdoc").ColumnName = "ec_numcom"
            If oEntityDcst IsNot Nothing Then RemoveHandler oEntityDcst.RemoteEvent, AddressOf GestisciEventiEntityDcst

        End Try
    End Function

    ''' <summary>
    ''' Forwards events from the credit-check entity unchanged to this object's own listeners.
    ''' </summary>
    Public Overridable Sub GestisciEventiEntityDcst(ByVal sender As Object, ByRef e As NTSEventArgs)
        Try
            ThrowRemoteEvent(e)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

#End Region

#Region " Gestione Entity Promo "

    ''' <summary>
    ''' Dispatches on TipoEvento. For the row events, e.Message holds a dttEc row index; for example
    ''' "3" selects the fourth row.
    ''' </summary>
    Public Overridable Sub Belbmenu_GestisciEventiEntity(ByVal sender As Object, ByRef e As NTSEventArgs)
        Try

            Select Case e.TipoEvento
                Case "CalcolaTotali"
                    ' The promotion flags are lowered around CalcolaTotali and restored
                    ' afterwards. If CalcolaTotali throws, the Catch runs and the flags keep their
                    ' lowered values.
                    bInCalcoloPromo = False
                    bAggiornaInterfacciaDaCalcolaTotali = False
                    bNonEventiResto = True
                    CalcolaTotali()
                    bNonEventiResto = False
                    bAggiornaInterfacciaDaCalcolaTotali = True
                    bInCalcoloPromo = True
                Case "bNoSalvaRiga"
                    ' The string "-1" is read as True, the numeric form of a VB True; any other
                    ' text gives False.
                    bNoSalvaRiga = (e.Message = "-1")
                Case "SettaValoriRiga"
                    SettaValoriRiga(dttEc.Rows(NTSCInt(e.Message)))
                Case "SettaPrezzoSconti"
                    Dim dttT As New DataTable
                    Dim dttEcLocale As DataRow = dttEc.Rows(NTSCInt(e.Message))
                    ValidaCodiceArticolo(NTSCStr(dttEcLocale.Item("ec_codart")), "", dttT)
                    ' Prices and discounts are reapplied only when the article code validates and
                    ' returns a row. Otherwise the row is left untouched.
                    If dttT.Rows.Count > 0 Then
                        ' The discount class comes from the article's ar_clascon, and the price
                        ' list comes from nClscan.
                        SettaCondCommerciali(True, True, False, dttEcLocale, NTSCInt(dttT.Rows(0).Item("ar_clascon")), nClscan, 0, False)
                        SettaValoriRiga(dttEcLocale)
                    End If
            End Select
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Sub

    Public Overridable Sub RemoveHandlerEntity()
        Try
            ' Detaches the promotion event handler from oCleComm.
            RemoveHandler oCleComm.RemoteEvent, AddressOf Belbmenu_GestisciEventiEntity
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Loads NTSPromozioni from the BEREGSRE library by name. When the error is reported rather
    ''' than rethrown, the method returns Nothing, so callers must test the result.
    ''' </summary>
    Public Overridable Function IstanziaNTSPromozioni() As NTSPromozioni
        Try
            Dim strErr As String = ""
            Dim objEntity As Object = Nothing
            If Not NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BEREGSRE", "BN__STD.NTSPromozioni", objEntity, strErr, False, "", "") Then
                Throw New NTSException(oApp.Tr(Me, 127791222114531250, "ERRORE in fase di creazione Entity:" & vbCrLf & "|" & strErr & "|"))
            End If
            Return CType(objEntity, NTSPromozioni)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Resets the document state and replaces the caller's DataSet with a new one, which ds being
    ''' ByRef makes visible to the caller. Returns False when CompilaTestata fails.
    ''' </summary>
    Public Overridable Function NuovaComanda(ByVal strDitta As String, ByRef ds As DataSet) As Boolean
        Dim dttT As New DataTable
        Try

            bHasChanges = False
            bBloccoDocumentoInChiusura = False
            bModifCastScad = False
            bCalcolaColli = True
            bCalcolaPesoLordo = True
            bCalcolaPesoNetto = True
            ' bCaricamentoDocumento stays True only while the document is being built; the Finally
            ' block clears it on every exit path.
            bCaricamentoDocumento = True
            bGenerazioneDocumentoAccontoAutomatica = False

            If dttTessera IsNot Nothing Then
                dttTessera.Dispose()
                dttTessera = Nothing
            End If
            ' The card table is always recreated empty, discarding any card data from the previous
            ' receipt.
            dttTessera = New DataTable

            ds.Dispose()
            ds = New DataSet

            strDittaCorrente = strDitta

            ' Each table takes its database structure, is renamed to the name the rest of the code
            ' uses, and is cloned into ds without rows.
            oCldGsre.GetTableStructure("TESTCOM", False, dttT, Nothing)
            dttT.TableName = "TESTA"
            ds.Tables.Add(dttT.Clone)
            dttT.Dispose()
            dttT = Nothing

            oCldGsre.GetTableStructure("MOVCOM", False, dttT, Nothing)
            dttT.TableName = "CORPO"
            ds.Tables.Add(dttT.Clone)
            dttT.Dispose()
            dttT = Nothing

            oCldGsre.GetTableStructure("REPRATRESI", False, dttT, Nothing)
            dttT.TableName = "REPRATRESI"
            ' The voucher barcode column is added before cloning, so it exists only in the DataSet
            ' copy of REPRATRESI.
            dttT.Columns.Add("xx_barcodebuono", GetType(String))
            ds.Tables.Add(dttT.Clone)
            dttT.Dispose()
            dttT = Nothing

            ImpostaDataset(ds, "C")


            ' Exactly one empty header row is added. CompilaTestata writes only to Rows(0).
            ds.Tables("TESTA").Rows.Add(ds.Tables("TESTA").NewRow)

            bNew = True

            bNoModifica = False

            bBlocchiAcconto = False
            bFatturaAcconto = False
            bBlocchiEvasioneImp = False
            bDocNonModificabile = False

            ' strTipo matches the "C" mode passed to ImpostaDataset above.
            strTipo = "C"

            If Not CompilaTestata(ds) Then Return False


            ' The operator is cleared only after CompilaTestata has already written et_opnome. The
            ' new header therefore keeps the previous operator, or the application user if no
            ' operator was set.
            If LeggiPers("RetailCambioUtenteObbligo", dttT) Then
                If CBool(dttT.Rows(0).Item("val")) Then
                    strOperatore = ""
                End If
            End If

            CalcolaMoltiplicatoreScontiTestata()

            AggiungiColonneUnbound(ds)

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            If dttT IsNot Nothing Then
                dttT.Dispose()
                dttT = Nothing
            End If
            bCaricamentoDocumento = False
        End Try
    End Function

    ''' <summary>
    ''' Fills header row 0 and the companion dttEtc row. Returns False when a required
    ''' personalization cannot be read or when no generic customer is defined.
    ''' </summary>
    Public Overridable Function CompilaTestata(ByRef ds As DataSet) As Boolean

        Dim dttT As New DataTable
        Try

            With ds.Tables("TESTA")

                If Not bNoPagamentiProposti Then
                    If Not LeggiPers("RetailDefPaga2", dttT) Then Return False
                    .Rows(0).Item("et_codpaga2") = dttT.Rows(0)("val")
                End If

                If Not LeggiPers("RetailClieGenerico", dttT) Then Return False

                ' The generic customer comes from the personalization first and falls back to the
                ' store's tb_cliepriv. For example, val 0 with tb_cliepriv 150 gives 150; when
                ' both are 0, a message is raised and the method returns False.
                If NTSCInt(dttT.Rows(0)("val")) = 0 Then
                    If NTSCInt(dttNegozio.Rows(0)("tb_cliepriv")) = 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", _
                            oApp.Tr(Me, 129400733010625000, _
                            "Non è stato specificato un cliente generico " _
                            & "nella personalizzazione GPV o nel negozio. Impossibile continuare.")))
                        Return False
                    Else
                        lClienteGenerico = NTSCInt(dttNegozio.Rows(0)("tb_cliepriv"))
                    End If
                Else
                    lClienteGenerico = NTSCInt(dttT.Rows(0)("val"))
                End If

                ' The next number for series "RE" is read, and the value returned by AggNuma after
                ' updating the counter becomes the receipt number.
                Dim lNumcom As Integer = oCldGsre.LegNuma(strDittaCorrente, "RE", " ", 0, True)
                lNumcom = oCldGsre.AggNuma(strDittaCorrente, "RE", " ", 0, lNumcom, True, False, "", Nothing)
                If Not LeggiPers("RetailDefTipobf", dttT) Then Return False
                ' A value of 0 leaves et_tipobf at its column default.
                If NTSCInt(dttT.Rows(0).Item("val")) <> 0 Then
                    .Rows(0)("et_tipobf") = dttT.Rows(0)("val")
                End If

                If Not LeggiPers("RetailDefTipoRk", dttT) Then Return False
                .Rows(0).Item("et_tipork") = dttT.Rows(0)("val")

                .Rows(0).Item("et_anno") = Now.Year
                .Rows(0).Item("et_conto") = lClienteGenerico
                .Rows(0).Item("et_datcom") = Now.ToShortDateString
                .Rows(0).Item("et_dtcomiva") = Now.ToShortDateString
                .Rows(0).Item("et_numcom") = lNumcom
                .Rows(0).Item("et_codrepc") = strNomePc
                .Rows(0).Item("et_opnome") = IIf(strOperatore = "", oApp.User.Nome, strOperatore)
                .Rows(0).Item("xx_totpunti") = 0
                .Rows(0).Item("et_acuradi") = strPeveAcurad
                .Rows(0).Item("et_dtiniz") = Now.ToShortDateString
                ' Hour and minute are joined with a comma as the decimal separator. For example,
                ' 14 hours with minute suffix "07" gives 14.07 after NTSCDec.
                .Rows(0).Item("et_oriniz") = NTSCDec(CStr(Now.Hour) & "," & strSuffisso00(Now.Minute))
                ' 1900 is the default TCO year; it is replaced below only when both TCO flags are
                ' set.
                .Rows(0).Item("et_annotco") = 1900
                ' If no second payment was proposed, the cash payment for this PC's code is used
                ' instead.
                If NTSCInt(.Rows(0).Item("et_codpaga2")) = 0 And bNoPagamentiProposti = False Then
                    Dim lPaga As Integer = 0
                    Me.oCldGsre.GetPagamentoContanti(lPaga, "", strDittaCorrente, NTSCStr(dttPC.Rows(0).Item("tb_codrepc")))
                    .Rows(0).Item("et_codpaga2") = lPaga
                End If
                If LeggiPers("RetailDefCommeca", dttT) = False Then Return False
                .Rows(0).Item("et_commeca") = dttT.Rows(0)("val")

                If LeggiPers("RetailDefSubCommeca", dttT) = False Then Return False
                .Rows(0).Item("et_subcommeca") = dttT.Rows(0)("val")

                ' dttEtc row 0 takes the document key of the header: type, year, series and
                ' number.
                dttEtc.Rows(0).Item("codditt") = strDittaCorrente
                dttEtc.Rows(0).Item("tm_tipork") = .Rows(0).Item("et_tipork")
                dttEtc.Rows(0).Item("tm_anno") = .Rows(0).Item("et_anno")
                dttEtc.Rows(0).Item("tm_serie") = .Rows(0).Item("et_serie")
                dttEtc.Rows(0).Item("tm_numdoc") = .Rows(0).Item("et_numcom")

                ' All 20 contract and amount column pairs are reset to zero.
                For c As Integer = 1 To 20
                    dttEtc.Rows(0).Item("tm_ccontr_" & c) = 0
                    dttEtc.Rows(0).Item("tm_impcont_" & c) = 0
                Next

                If bModTCO And bAttivaRecentTCO Then
                    Dim lAnnoForz As Integer = NTSCInt(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "ForzaAnnoTCO", "0", " ", "0"))
                    ' A nonzero forced year takes priority over the RECENT values, and only then
                    ' is the forced season read.
                    If lAnnoForz <> 0 Then
                        .Rows(0).Item("et_annotco") = lAnnoForz
                        .Rows(0).Item("et_codstag") = NTSCInt(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "ForzaStagioneTCO", "0", " ", "0"))
                    Else
                        .Rows(0).Item("et_annotco") = NTSCInt(oCldGsre.GetSettingBus("BSREGSRE", "RECENT", ".", "AnnoTCO", "1900", " ", "1900"))
                        .Rows(0).Item("et_codstag") = NTSCInt(oCldGsre.GetSettingBus("BSREGSRE", "RECENT", ".", "CodstagTCO", "0", " ", "0"))
                    End If
                End If

                ' The warehouse is set only when exactly one candidate exists. With zero or
                ' several candidates, a warning is raised and the method still returns True.
                If NTSCInt(.Rows(0).Item("et_magaz")) = 0 Then
                    Dim dr() As DataRow
                    dr = GetMagazzinoPerTestata()
                    If dr.Length = 1 Then
                        .Rows(0).Item("et_magaz") = dr(0).Item("tb_codmaga")
                    Else
                        ThrowRemoteEvent(New NTSEventArgs("", _
                                oApp.Tr(Me, 129847441227269636, _
                                    "Attenzione! Non è stato possibile definire il codice magazzino.")))
                    End If
                End If

            End With

            ' The receipt description is set only after the header values above are in place.
            ImpostaDescrizioneScontrinoStampato(ds)

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

End Class
