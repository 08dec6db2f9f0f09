' Imports selected source documents into the document being edited, whose header is the single row
' of dttEt and whose rows are dttEc. Type "A" is handed to ImportaAcconti, and type "C" loads each
' selected comanda not yet present via oCldGsre.ApriComanda and passes it to ImportaComanda. Every
' other type first builds a sorted work table of the selected documents or rows. It then walks
' that table: an entry with no order number becomes a new row at once, while any other entry loads
' the order header with GetTestord, copies it into dttEt on the first import or checks it against
' dttEt later, then loads the order rows with GetMovord and writes each through ScriviRigaOrd.
' bInImportaOrdini stays set for the whole call.
Imports SytaVan.CLN__STD


Partial Public Class CLEREGSRE
	Inherits CLERECORE
	
	'
	'=======================================================================
	Public Overridable Function ImportaOrdini(ByVal strTipoOrdine As String, ByRef dttOrd As DataTable) As Boolean
		'-----------------------------------------------------------------------------------------------------------------------------------------------------------
		'			appoggio in cui salvo i dati di testata del documento da importare
		'-----------------------------------------------------------------------------------------------------------------------------------------------------------
		Dim dttTestOrd As DataTable = New DataTable
		'-----------------------------------------------------------------------------------------------------------------------------------------------------------
		'			appoggio in cui salvo le righe evaso o aevadere dei documenti selezionati
		'-----------------------------------------------------------------------------------------------------------------------------------------------------------
		Dim dttRigheEvaAeva As DataTable = New DataTable
		'
		Dim dttTestOrdAP As DataTable = New DataTable
		'-----------------------------------------------------------------------------------------------------------------------------------------------------------
		'			appoggio in cui di volta in volta salvo le righe del documento da importare
		'-----------------------------------------------------------------------------------------------------------------------------------------------------------
		Dim dttRigheOrd As DataTable = New DataTable
		'-----------------------------------------------------------------------------------------------------------------------------------------------------------
		'			appoggio letto insieme alle righe del documento da importare
		'-----------------------------------------------------------------------------------------------------------------------------------------------------------
		Dim dttRForn As DataTable = New DataTable
		'
		Dim dttRipartRiga As DataTable = New DataTable
		Dim dttRigheAP As DataTable = New DataTable
		'
		Dim bNewEvasione As Boolean = False
		'
		Dim dttTestAp As DataTable = New DataTable
		'
		Dim i As Integer
		Dim bTrovato As Boolean
		'
		Dim strDatiEchi As String
		Dim strMsg As String
		Dim strFrase As String = ""
		'
		Try
			' The flag is set for the whole call and reset in the Finally block, so it is cleared
			' on every exit path, including the early Exit Function branches and exceptions.
			bInImportaOrdini = True
			'
			If dttOrd.Rows.Count = 0 Then
				ImportaOrdini = True
				Exit Function
			End If
			'
			Select Case strTipoOrdine
				'
				Case "A"
					' Down payments take a separate path, and its result is returned as this
					' function's result.
					ImportaOrdini = ImportaAcconti(dttOrd)
					Exit Function
				Case "C"
					Dim rowOrd As DataRow
					' Only comande whose xxt_sel is 'S' are considered.
					For Each rowOrd In dttOrd.Select("xxt_sel = 'S'")
						' A comanda whose number already appears in dttEc's xxo_comanda is
						' skipped, so importing twice adds no duplicate rows.
						If dttEc.Select("xxo_comanda = " & NTSCInt(rowOrd("tc_numcom"))).Length > 0 Then
							'già importato
						Else
							Dim dsShared As DataSet = Nothing
							oCldGsre.ApriComanda(strDittaCorrente, NTSCInt(rowOrd("tc_numcom")), dsShared)
							ImportaComanda(dsShared)
						End If
					Next
					' Returns True for the whole comanda import without looking at the outcome of
					' ImportaComanda.
					ImportaOrdini = True
					Exit Function
			End Select
			'
			'O R D I N I
			'
			'-----------------------------------------------------------------------------------------------------------------------------------------------------------
			'		Creo colonne dell'appoggio dttRigheEvaAeva
			'-----------------------------------------------------------------------------------------------------------------------------------------------------------
			dttRigheEvaAeva.Columns.Clear()
			' Work table of what to import: one row per selected document for type "T", or one row
			' per selected source row for other types. The tt_ key columns later drive GetTestord
			' and GetMovord.
			dttRigheEvaAeva.Columns.Add("tt_tipork", GetType(String))
			dttRigheEvaAeva.Columns.Add("tt_anno", GetType(Integer))
			dttRigheEvaAeva.Columns.Add("tt_serie", GetType(String))
			dttRigheEvaAeva.Columns.Add("tt_numero", GetType(Integer))
			dttRigheEvaAeva.Columns.Add("tt_riga", GetType(Integer))
			dttRigheEvaAeva.Columns.Add("tt_quadaeva", GetType(Decimal))
			dttRigheEvaAeva.Columns.Add("tt_flevasdaeva", GetType(String))
			' Adds 24 extra quantity columns, named tt_quadaeva plus strSuffisso00(i), next to the
			' total in tt_quadaeva.
			For i = 1 To 24
				dttRigheEvaAeva.Columns.Add("tt_quadaeva" & strSuffisso00(i), GetType(Decimal))
			Next
			dttRigheEvaAeva.Columns.Add("tt_codart", GetType(String))
			dttRigheEvaAeva.Columns.Add("tt_fase", GetType(Integer))
			For Each drowDoc As DataRow In dttOrd.Rows
				' The two selection modes use different flag columns. Only "N" excludes an entry,
				' so any other value, including an empty one, is imported.
				If strTipoOrdine = "T" Then
					If NTSCStr(drowDoc("xx_sel")) = "N" Then
						Continue For
					End If
				Else
					If NTSCStr(drowDoc("xx_seleziona")) = "N" Then
						Continue For
					End If
				End If
				'
				dttRigheEvaAeva.Rows.Add() 'utilizzo indicatori
				With dttRigheEvaAeva.Rows(dttRigheEvaAeva.Rows.Count - 1)
					' A whole document is stored with riga 0 and all quantities 0. With riga 0,
					' the test before ScriviRigaOrd marks every row of that document as matched.
					If strTipoOrdine = "T" Then
						.Item("tt_tipork") = drowDoc("td_tipork")
						.Item("tt_anno") = drowDoc("td_anno")
						.Item("tt_serie") = drowDoc("td_serie")
						.Item("tt_numero") = drowDoc("td_numord")
						.Item("tt_riga") = 0
						.Item("tt_quadaeva") = 0
						.Item("tt_flevasdaeva") = "C"
						.Item("tt_codart") = ""
						.Item("tt_fase") = 0
						For i = 1 To 24
							dttRigheEvaAeva.Rows(dttRigheEvaAeva.Rows.Count - 1).Item("tt_quadaeva" & strSuffisso00(i)) = 0
						Next
						
					Else
						'S E L E Z I O N E   R I G H E 
						.Item("tt_tipork") = drowDoc("mo_tipork")
						.Item("tt_anno") = drowDoc("mo_anno")
						.Item("tt_serie") = drowDoc("mo_serie")
						.Item("tt_numero") = drowDoc("mo_numord")
						.Item("tt_riga") = drowDoc("mo_riga")
						.Item("tt_quadaeva") = drowDoc("xx_quadaeva")
						.Item("tt_flevasdaeva") = drowDoc("xx_flevasdaeva")
						.Item("tt_codart") = drowDoc("mo_codart")
						.Item("tt_fase") = drowDoc("mo_fase")
						'--------------------------------------------------------------------
						'inserisco le quantità evase aevadere x riga
						If dttOrd.Columns.Contains("xx_quadaeva01") Then
							For i = 1 To 24
								dttRigheEvaAeva.Rows(dttRigheEvaAeva.Rows.Count - 1).Item("tt_quadaeva" & strSuffisso00(i)) = _
																										drowDoc("xx_quadaeva" & strSuffisso00(i))
							Next
						Else
							For i = 1 To 24
								dttRigheEvaAeva.Rows(dttRigheEvaAeva.Rows.Count - 1).Item("tt_quadaeva" & strSuffisso00(i)) = 0
							Next
						End If
					End If
				End With
			Next
			'-----------------------------------------------------------------------------------------------------------------------------------------------------------
			'		Ordino in modo crescente righe evaso e aevadere
			'-----------------------------------------------------------------------------------------------------------------------------------------------------------
			dttRigheEvaAeva.AcceptChanges()
			' The empty filter keeps every row, and the sort groups the rows of each order and
			' orders them by row number. For example, (R, 1, "A", 10, 3) is processed after (R, 1,
			' "A", 10, 1). The first order reached is the one whose header is copied into dttEt.
			Dim dtrEvaAevaTot() As DataRow = dttRigheEvaAeva.Select("", _
											"tt_tipork, tt_anno, tt_serie, tt_numero, tt_riga")
			
			For Each drowEvaAevaTot As DataRow In dtrEvaAevaTot
				
				' bNewEvasione is True only while a freshly added dttEc row is still unsaved. The
				' Catch block uses it to remove that row.
				bNewEvasione = False
				
				' An entry with order number 0 has no source order to load, so it is written
				' directly as a new dttEc row from its own item code, phase and quantity.
				If NTSCInt(drowEvaAevaTot("tt_numero")) = 0 Then
					dttEc.Rows.Add(dttEc.NewRow)
					bNewEvasione = True
					With dttEc.Rows(dttEc.Rows.Count - 1)
						.Item("codditt") = "."
						.Item("codditt") = strDittaCorrente
						.Item("ec_codart") = drowEvaAevaTot("tt_codart")
						.Item("ec_fase") = drowEvaAevaTot("tt_fase")
						' Packages and quantity both take the requested quantity.
						.Item("ec_colli") = drowEvaAevaTot("tt_quadaeva")
						.Item("ec_quant") = drowEvaAevaTot("tt_quadaeva")
						' The first of the 24 quantities that is above zero picks index i. For
						' example, with quantities 0, 0, 5, … the index is 3. TABTAGL is then read
						' for ec_tcindtagl and its tb_dest column with that suffix goes into
						' ec_tctaglia. Exit For stops at the first hit.
						If drowEvaAevaTot.Table.Columns.Contains("tt_quadaeva01") Then
							For i = 1 To 24
								If NTSCDec(drowEvaAevaTot("tt_quadaeva" & strSuffisso00(i))) > 0 Then
									Dim dttTags_msf As New DataTable
									Dim strErr As String = ""
									Call oCldGsre.ValCodiceDb(NTSCStr(.Item("ec_tcindtagl")), strDittaCorrente, "TABTAGL", "N", strErr, dttTags_msf, "", "", "")
									.Item("ec_tctaglia") = dttTags_msf.Rows(0).Item("tb_dest" & strSuffisso00(i))
									Exit For
								End If
							Next
						End If

						' ec_stasino is "N" only when the flag is "S" and the quantity is 0. Flag
						' "S" with quantity 2, or flag "C" with quantity 0, both give "S".
						If drowEvaAevaTot("tt_flevasdaeva").ToString = "S" And _
							NTSCDec(drowEvaAevaTot("tt_quadaeva")) = 0 Then
							.Item("ec_stasino") = "N"
						Else
							.Item("ec_stasino") = "S"
						End If
					End With
					'--------------------------------
					'salvo record testata evasione
					'--------------------------------
					If RecordSalva(dttEc.Rows.Count - 1, False, Nothing) = False Then
						dttEc.Rows(dttEc.Rows.Count - 1).Delete()
						ImportaOrdini = False
						Exit Function
					End If
					' The row is saved, so the Catch block must no longer delete it.
					bNewEvasione = False
				Else
					'recupero TESTATA ordine da importare
					If oCldGsre.GetTestord(strDittaCorrente, drowEvaAevaTot("tt_tipork").ToString, NTSCInt(drowEvaAevaTot("tt_anno")), drowEvaAevaTot("tt_serie").ToString, NTSCInt(drowEvaAevaTot("tt_numero")), dttTestOrd) = False Then
						ImportaOrdini = False
						Exit Function
					End If
					' strFrase is declared outside the loop, so for any other tipork it keeps the
					' label of the previous entry, or "" at the start.
					Select Case drowEvaAevaTot("tt_tipork").ToString
						Case "R"
							strFrase = "IMPEGNO CLIENTE"
						Case "Q"
							strFrase = "PREVENTIVO"
					End Select
					' An empty dttEc means this is the first document going into the current one,
					' so its header is copied into dttEt. When dttEc already has rows, including
					' one added by an order-number-0 entry, the header is only compared instead.
					If dttEc.Rows.Count = 0 Then
						Dim drowTd As DataRow
						drowTd = dttTestOrd.Rows(0)
						'se è la prima: carico testata evasione con dati ordine
						strMsg = oApp.Tr(Me, _
							128734887941823839 _
							, "Attenzione! I seguenti campi del |" & strFrase & "| serie '|" & _
							 drowTd("td_serie").ToString & "|' numero |" & drowTd("td_numord").ToString & "| differiscono dal documento corrente:" & vbCrLf & vbCrLf)
						' On the first import only the exemption code is checked. If it differs,
						' the user gets a yes/no question through ThrowRemoteEvent, and "NO" skips
						' this document by jumping to the end of the loop body.
						strDatiEchi = ""
						If NTSCInt(drowTd("td_codese")) <> NTSCInt(dttEt.Rows(0).Item("et_codese")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
														  128581071120781250 _
														  , "- Codice esenzione |" & NTSCInt(drowTd("td_codese")) & "|" & vbCrLf)
						End If
						If strDatiEchi <> "" Then
							strMsg = strMsg & strDatiEchi & vbCrLf & _
									 oApp.Tr(Me, _
											128706345495937500, _
											"Forzare l'inserimento dell'|" & strFrase & "|?")
							Dim evPar2 As New NTSEventArgs("MSG_YESNO", strMsg)
							ThrowRemoteEvent(evPar2)
							If evPar2.RetValue = "NO" Then
								GoTo NoProcessaRigheMovord
							End If
						End If
						'se sono arrivato qui allora il documento è importabile..e popolo anche la testata....
						dttEt.Rows(0).Item("et_scorpo") = drowTd("td_scorpo")
						dttEt.Rows(0).Item("et_flspinc") = drowTd("td_flspinc")
						'--------------------------------
						dttEt.Rows(0).Item("et_codpaga2") = 0
						dttEt.Rows(0).Item("et_codpaga") = 0
						dttEt.Rows(0).Item("et_codpaga") = drowTd("td_codpaga")
						dttEt.Rows(0).Item("et_codpaga2") = drowTd("td_codpaga2")
						' The payment date comes from the current document's et_datcom, not from
						' the order.
						dttEt.Rows(0).Item("et_datapag") = NTSCDate(dttEt.Rows(0).Item("et_datcom"))
						'
						If bNew Or strTipo = "C" Then
							If NTSCInt(dttEt.Rows(0).Item("et_codagen")) <> NTSCInt(drowTd("td_codagen")) Then
								dttEt.Rows(0).Item("et_codagen") = drowTd("td_codagen")
							End If
						End If
						If NTSCInt(dttEt.Rows(0).Item("et_listino")) <> _
						   NTSCInt(drowTd("td_listino")) Then
							dttEt.Rows(0).Item("et_listino") = drowTd("td_listino")
						End If
						If NTSCInt(dttEt.Rows(0).Item("et_controp")) <> _
						   NTSCInt(drowTd("td_controp")) Then
							dttEt.Rows(0).Item("et_controp") = drowTd("td_controp")
						End If
						dttEt.Rows(0).Item("et_scont1") = drowTd("td_scont1")
						dttEt.Rows(0).Item("et_scont2") = drowTd("td_scont2")
						dttEt.Rows(0).Item("et_scopag") = drowTd("td_scopag")
						If NTSCInt(dttEt.Rows(0).Item("et_codese")) <> _
						   NTSCInt(drowTd("td_codese")) Then
							dttEt.Rows(0).Item("et_codese") = drowTd("td_codese")
						End If
						' Warehouses are copied only when bIgnoraMagTestata1Ordine is False and
						' the order has a non-zero code, so a 0 in the order never blanks the
						' current warehouse.
						If bIgnoraMagTestata1Ordine = False Then
							If NTSCInt(drowTd("td_magaz")) <> 0 _
							And NTSCInt(dttEt.Rows(0).Item("et_magaz")) <> NTSCInt(drowTd("td_magaz")) Then
								dttEt.Rows(0).Item("et_magaz") = drowTd("td_magaz")
							End If
							If NTSCInt(drowTd("td_magaz2")) <> 0 _
							And NTSCInt(dttEt.Rows(0).Item("et_magaz2")) <> NTSCInt(drowTd("td_magaz2")) Then
								dttEt.Rows(0).Item("et_magaz2") = drowTd("td_magaz2")
							End If
						End If
						If bAbbuoniSuOrdini Then
							dttEt.Rows(0).Item("et_totdoc") = drowTd("td_totdoc")
							' IIf evaluates both arguments, so td_abbuono is read even for row
							' imports and must exist in dttTestOrd. For types other than "T" the
							' allowance is set to 0.
							dttEt.Rows(0).Item("et_abbuono") = NTSCDec(IIf(strTipoOrdine = "T", drowTd("td_abbuono"), 0))
						End If
						'++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
						dttEt.Rows(0).Item("et_speacc") = drowTd("td_speacc")
						'++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
						dttEt.Rows(0).Item("et_speimb") = drowTd("td_speimb")
						dttEt.Rows(0).Item("et_acuradi") = drowTd("td_acuradi")
						dttEt.Rows(0).Item("et_vettor") = drowTd("td_vettor")
						dttEt.Rows(0).Item("et_vettor2") = drowTd("td_vettor2")
						dttEt.Rows(0).Item("et_porto") = drowTd("td_porto")
						' The season fields are copied only when the order carries a year above
						' 1900, which treats 0 or an unset year as absent.
						If NTSCInt(drowTd("td_annotco")) > 1900 Then
							dttEt.Rows(0).Item("et_annotco") = drowTd("td_annotco")
							dttEt.Rows(0).Item("et_codstag") = drowTd("td_codstag")
						End If
						dttEt.Rows(0).Item("et_codcfam") = drowTd("td_codcfam")
						'***********************************************************************************************
						dttEt.Rows(0).Item("et_coddest") = drowTd("td_coddest")
						dttEt.Rows(0).Item("et_coddest2") = drowTd("td_coddest2")
						'***********************************************************************************************
						dttEt.Rows(0).Item("et_codagen2") = drowTd("td_codagen2")
						' Reference and notes are filled from the order only when the current
						' document's value is blank, so text already entered is kept.
						If NTSCStr(dttEt.Rows(0).Item("et_riferim")).Trim = "" Then
							dttEt.Rows(0).Item("et_riferim") = NTSCStr(drowTd("td_riferim"))
						End If
						If NTSCStr(dttEt.Rows(0).Item("et_note")).Trim = "" Then
							dttEt.Rows(0).Item("et_note") = NTSCStr(drowTd("td_note"))
						End If
						dttEt.Rows(0).Item("et_commeca") = drowTd("td_commeca")
						dttEt.Rows(0).Item("et_subcommeca") = drowTd("td_subcommeca")
						dttEt.Rows(0).Item("et_codaspe") = drowTd("td_codaspe")
						dttEt.Rows(0).Item("et_aspetto") = drowTd("td_aspetto")
						dttEt.Rows(0).Item("et_caustra") = drowTd("td_caustra")
						'++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
						dttEt.Rows(0).Item("et_codcena") = drowTd("td_codcena")
						dttEt.Rows(0).Item("et_coddivi") = drowTd("td_coddivi")
						dttEt.Rows(0).Item("et_codcli") = drowTd("td_codcli")
						'++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
						dttEt.Rows(0).Item("et_abi") = drowTd("td_abi")
						dttEt.Rows(0).Item("et_cab") = drowTd("td_cab")
						dttEt.Rows(0).Item("et_banc1") = NTSCStr(drowTd("td_banc1"))
						dttEt.Rows(0).Item("et_banc2") = NTSCStr(drowTd("td_banc2"))
						dttEt.Rows(0).Item("et_codbanc") = drowTd("td_codbanc")
						'++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
						dttEt.Rows(0).Item("et_contfatt") = drowTd("td_contfatt")
						' When bDataPromoDocu is set, the promotion date and flag stay as they are
						' in the current document.
						If Not bDataPromoDocu Then
							dttEt.Rows(0).Item("et_datpromo") = drowTd("td_datpromo")
							dttEt.Rows(0).Item("et_orpromo") = drowTd("td_orpromo")
						End If
						'
						drowTd = Nothing
						' The updated header must pass OkTestata, otherwise the import stops with
						' False before any row of this order is written.
						If Not OkTestata() Then
							ImportaOrdini = False
							Exit Function
						End If
						' Set only after the first header has been copied and validated.
						bBlocchiEvasioneImp = True
					Else
						' Header of a later order: it is compared with dttEt, never copied into
						' it.
						Dim drowTd As DataRow
						drowTd = dttTestOrd.Rows(0)
						'
						If NTSCStr(drowTd("td_scorpo")) <> _
						   NTSCStr(dttEt.Rows(0).Item("et_scorpo")) Then
							'segnalo fatto di avere scorporo diverso
							Dim evPar2 As New NTSEventArgs("", oApp.Tr(Me, _
															  129772503910336200, _
															  "ATTENZIONE! Il flag di scorporo dell'ordine che si sta importando è diverso rispetto a quello dell'ordine precedentemente importato."))
							ThrowRemoteEvent(evPar2)
							GoTo NoProcessaRigheMovord
						End If
						'se non è la prima controllo alcuni campi
						strMsg = oApp.Tr(Me, _
							128705520786718750 _
							, "Attenzione! I seguenti campi del |" & strFrase & "| serie '|" & _
							 drowTd("td_serie").ToString & "|' numero |" & drowTd("td_numord").ToString & "| differiscono dal documento corrente:" & vbCrLf & vbCrLf)
						' Each differing field adds one line to strDatiEchi. The question is asked
						' only if at least one line was added.
						strDatiEchi = ""
						If NTSCDec(drowTd("td_scont1")) <> NTSCDec(dttEt.Rows(0).Item("et_scont1")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
														  128581679715156250 _
														  , "- Sconto 1 di testata |" & NTSCDec(drowTd("td_scont1")).ToString(oApp.FormatSconti) & "%|" & vbCrLf)
						End If
						If NTSCDec(drowTd("td_scont2")) <> NTSCDec(dttEt.Rows(0).Item("et_scont2")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
														  128581679729687500 _
														  , "- Sconto 2 di testata |" & NTSCDec(drowTd("td_scont2")).ToString(oApp.FormatSconti) & "%|" & vbCrLf)
						End If
						' Payment code: if the current one is 0 and the order's is not, the
						' order's code is taken silently. If the order's is 0, nothing happens.
						' Only two different non-zero codes, such as 5 and 7, are listed.
						If NTSCInt(drowTd("td_codpaga")) <> NTSCInt(dttEt.Rows(0).Item("et_codpaga")) Then
							If NTSCInt(dttEt.Rows(0).Item("et_codpaga")) = 0 And _
								NTSCInt(drowTd("td_codpaga")) <> 0 Then
								dttEt.Rows(0).Item("et_codpaga") = NTSCInt(drowTd("td_codpaga"))
							ElseIf NTSCInt(drowTd("td_codpaga")) <> 0 Then
								strDatiEchi = strDatiEchi & oApp.Tr(Me, _
													128734889413257839 _
													, "- Codice pagamento |" & NTSCInt(drowTd("td_codpaga")) & "|" & vbCrLf)
							End If
						End If
						If NTSCInt(drowTd("td_tipobf")) <> NTSCInt(dttEt.Rows(0).Item("et_tipobf")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
												128734889472537839 _
												, "- Codice tipo Bolla/Fattura |" & NTSCInt(drowTd("td_tipobf")) & "|" & vbCrLf)
						End If
						If NTSCDec(drowTd("td_scopag")) <> NTSCDec(dttEt.Rows(0).Item("et_scopag")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
												128734889538993839 _
												, "- Sconto pagamento |" & NTSCDec(drowTd("td_scopag")).ToString(oApp.FormatSconti) & "|" & vbCrLf)
						End If
						If NTSCInt(drowTd("td_codagen")) <> NTSCInt(dttEt.Rows(0).Item("et_codagen")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
												128734889603265839 _
												, "- Codice agente |" & NTSCInt(drowTd("td_codagen")) & "|" & vbCrLf)
						End If
						If NTSCInt(drowTd("td_codagen2")) <> NTSCInt(dttEt.Rows(0).Item("et_codagen2")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
												128734889676117839 _
												, "- Codice subagente |" & NTSCInt(drowTd("td_codagen2")) & "|" & vbCrLf)
						End If
						If NTSCInt(drowTd("td_codese")) <> NTSCInt(dttEt.Rows(0).Item("et_codese")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
												128734889740233839 _
												, "- Codice esenzione |" & NTSCInt(drowTd("td_codese")) & "|" & vbCrLf)
						End If
						If NTSCInt(drowTd("td_magaz")) <> NTSCInt(dttEt.Rows(0).Item("et_magaz")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
												128734889809653839 _
												, "- Codice 1° magazzino |" & NTSCInt(drowTd("td_magaz")) & "|" & vbCrLf)
						End If
						If NTSCInt(drowTd("td_magaz2")) <> NTSCInt(dttEt.Rows(0).Item("et_magaz2")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
												128734889868933839 _
												, "- Codice 2° magazzino |" & NTSCInt(drowTd("td_magaz2")) & "|" & vbCrLf)
						End If
						If NTSCInt(drowTd("td_commeca")) <> NTSCInt(dttEt.Rows(0).Item("et_commeca")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
												128700021577500000 _
												, "- Codice commessa |" & NTSCInt(drowTd("td_commeca")) & "|" & vbCrLf)
						End If
						If NTSCStr(drowTd("td_subcommeca")) <> NTSCStr(dttEt.Rows(0).Item("et_subcommeca")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
												128700021911875000 _
												, "- Codice sub-commessa |" & NTSCStr(drowTd("td_subcommeca")) & "|" & vbCrLf)
						End If
						If NTSCInt(drowTd("td_coddest")) <> NTSCInt(dttEt.Rows(0).Item("et_coddest")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
												128581684888906250 _
												, "- Codice 1° destinazione |" & NTSCInt(drowTd("td_coddest")) & "|" & vbCrLf)
						End If
						If NTSCInt(drowTd("td_coddest2")) <> NTSCInt(dttEt.Rows(0).Item("et_coddest2")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
												128581685136562500 _
												, "- Codice 2° destinazione |" & NTSCInt(drowTd("td_coddest2")) & "|" & vbCrLf)
						End If
						If NTSCInt(drowTd("td_codcena")) <> NTSCInt(dttEt.Rows(0).Item("et_codcena")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
												128700021042187500 _
												, "- Codice centro C.A. |" & NTSCInt(drowTd("td_codcena")) & "|" & vbCrLf)
						End If
						If NTSCInt(drowTd("td_coddivi")) <> NTSCInt(dttEt.Rows(0).Item("et_coddivi")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
												129446833335126953 _
												, "- Codice divisione C.A. |" & NTSCInt(drowTd("td_coddivi")) & "|" & vbCrLf)
						End If
						If NTSCInt(drowTd("td_codcli")) <> NTSCInt(dttEt.Rows(0).Item("et_codcli")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
												129446833348330078 _
												, "- Codice cliente C.A. |" & NTSCInt(drowTd("td_codcli")) & "|" & vbCrLf)
						End If
						' The order's promotion date is compared only when it is not the 1900
						' default.
						If NTSCDate(drowTd("td_datpromo")) <> New Date(1900, 1, 1) And _
						   NTSCDate(drowTd("td_datpromo")) <> NTSCDate(dttEt.Rows(0).Item("et_datpromo")) Then
							strDatiEchi = strDatiEchi & oApp.Tr(Me, _
												129598762754531250 _
												, "- Data promozione |" & NTSCDate(drowTd("td_datpromo")).ToShortDateString & "|" & vbCrLf)
						End If
						' Answering yes keeps dttEt unchanged and imports the rows anyway.
						' Answering "NO" skips this document.
						If strDatiEchi <> "" Then
							strMsg = strMsg & strDatiEchi & vbCrLf & _
									 oApp.Tr(Me, _
											128706363720937500, _
											 "Forzare l'inserimento dell'|" & strFrase & "| mantenendo i dati di testata presenti nel documento?")

							Dim evPar2 As New NTSEventArgs("MSG_YESNO", strMsg)
							ThrowRemoteEvent(evPar2)
							If evPar2.RetValue = "NO" Then
								GoTo NoProcessaRigheMovord
							End If
						End If
						'      
						drowTd = Nothing
					End If
					'RECUPERO RIGHE DI MOVORD DEL DOCUMENTO DA IMPORTARE
					If oCldGsre.GetMovord(strDittaCorrente, drowEvaAevaTot("tt_tipork").ToString, NTSCInt(drowEvaAevaTot("tt_anno")), _
						drowEvaAevaTot("tt_serie").ToString, NTSCInt(drowEvaAevaTot("tt_numero")), NTSCInt(drowEvaAevaTot("tt_riga")), dttRigheOrd, dttRForn) = False Then
						GoTo NoProcessaRigheMovord
					End If
					If dttRigheOrd.Rows.Count = 0 Then
						GoTo NoProcessaRigheMovord
					End If
					For Each drowMovord As DataRow In dttRigheOrd.Rows
						' bTrovato is False only for a specific row whose residual, mo_quant minus
						' mo_quaeva rounded to 3 decimals, differs from the requested quantity.
						' For example, 10 − 4 = 6 matches a request of 6 but not a request of 5.
						' Entries with riga 0 are always True.
						If ArrDbl(NTSCDec(drowMovord("mo_quant")) - NTSCDec(drowMovord("mo_quaeva")), 3) <> ArrDbl(NTSCDec(drowEvaAevaTot("tt_quadaeva")), 3) AndAlso _
							NTSCInt(drowEvaAevaTot("tt_riga")) <> 0 Then
							bTrovato = False
						Else
							bTrovato = True
						End If
						' Each row is written together with its dttRForn rows matched by mo_riga,
						' the order header's discounts, payment discount and exemption, the
						' request quantity and flag, and the work row itself.
						Call ScriviRigaOrd(strTipoOrdine, dttEc, drowMovord, dttRForn.Select("mo_riga = " & drowMovord("mo_riga").ToString), _
											NTSCDec(dttTestOrd.Rows(0).Item("td_scont1")), NTSCDec(dttTestOrd.Rows(0).Item("td_scont2")), NTSCDec(dttTestOrd.Rows(0).Item("td_scopag")), _
											NTSCDec(drowEvaAevaTot("tt_quadaeva")), drowEvaAevaTot("tt_flevasdaeva").ToString, bTrovato, _
											NTSCInt(dttTestOrd.Rows(0).Item("td_codese")), drowEvaAevaTot, 0)
					Next
					' Both tables are emptied after each entry's rows have been written.
					dttRigheOrd.Clear()
					dttRForn.Clear()
				End If
' Every skipped document jumps here, and the loop continues with the next work row.
NoProcessaRigheMovord:
			Next
			'
			If bKitDaOrdini Then
				Call AggRifKit(dttEt.Rows(0)("et_tipork").ToString)
				bKitDaOrdini = False
			End If
			ImportaOrdini = True
			'Ritorno l'esito OK
			Exit Function
			'
		Catch Err As Exception
			' Removes a new dttEc row that was added but not yet saved when the exception
			' occurred.
			If bNewEvasione Then
				dttEc.Rows(dttEc.Rows.Count - 1).Delete()
			End If
			' GestErrorCallThrow decides whether the error is rethrown as NTSException or sent as
			' a remote event. In the second case the function returns its default value, False.
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
		Finally
			' Runs on every exit: resets the import flag and empties the work tables.
			bInImportaOrdini = False    'RESETTO ALL'USCITA
			dsShared.AcceptChanges()
			dttTestOrd.Clear()
			dttRigheEvaAeva.Clear()
			dttTestOrdAP.Clear()
			dttRigheOrd.Clear()
			dttRForn.Clear()
			dttRipartRiga.Clear()
			dttRigheAP.Clear()
			dttTestAp.Clear()
		End Try
	End Function

End Class
