' Turns the split fields of one imported text line into document rows in dttEc, reading header
' data such as et_conto and et_scorpo from the first row of dttEt. When the line carries a type
' marker, ElaboraTipoRiga sets the field offset. For type 2 and 3 records it writes serial or size
' and quantity into the row added last, cloning that row when it is already used. For ordinary
' lines, RicercaArticolo resolves the article code from the layout, and CompletaDatiRiga then
' appends and fills the row. The shorter overloads pass phase 0 and an empty size, and they only
' log errors.
Imports SytaVan.CLN__STD
Imports Microsoft.VisualBasic.Strings
Imports SytaVan.CLN_FN_STD
Partial Public Class CLEREGSRE
	Inherits CLERECORE
	''' <summary>
	''' With bTipoRiga set, strPart(0) holds the record type and the data starts at index 1, so
	''' lStart becomes 1; otherwise the data starts at 0. The result is True only for types 2 and 3;
	''' any other type, including "1", leaves it at the default False.
	''' </summary>
	Public Overridable Function ElaboraImportazione_ElaboraTipoRiga(ByVal strPart() As String, ByVal strDec As String, ByRef lStart As Integer, ByVal bTipoRiga As Boolean) As Boolean
		Dim dttArt As New DataTable
		Try
			If bTipoRiga Then
				lStart = 1
				Select Case strPart(0)
					Case "2"
						' A row that already has a serial is never overwritten: a copy is appended
						' with ec_riga one higher. For example, row 3 holding serial A plus a
						' record for serial B gives row 4 carrying B.
						If NTSCStr(dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_matric")) <> "" Then
							'Aggiungo una riga
							dttEc.Rows.Add()
							' After Rows.Add, the new row is at Count-1 and the row it copies is
							' at Count-2.
							dttEc.Rows(dttEc.Rows.Count - 1).ItemArray = dttEc.Rows(dttEc.Rows.Count - 2).ItemArray
							dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_riga") = NTSCInt(dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_riga")) + 1
						End If
						dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_matric") = strPart(1)
						dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_quant") = strPart(2)
						Try
							' The file's decimal separator strDec is swapped for a comma before
							' conversion, so with strDec "." the text " 2.5 " becomes "2,5". If
							' the conversion throws, the catch below logs it and stores 1.
							dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_quant") = NTSCDec(strPart(2).Trim.Replace(strDec, ","))
						Catch ex As Exception
							LogWrite(oApp.Tr(Me, 129252972890937500, "Valore '|" & strPart(2).Trim & "| non valido per le quantità, verrà inserito 1."), True)
							dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_quant") = 1
						End Try
						ElaboraImportazione_ElaboraTipoRiga = True
					Case "3"
						oCldGsre.ValCodiceDb(NTSCStr(dttEc.Rows(dttEc.Rows.Count - 1).Item("xxo_codtagl")), strDittaCorrente, "TABTAGL", "N", "", dttArt)
						Dim k As Integer = 1
						' After the marker, the parts come in pairs of size code and quantity. For
						' example, "3;S;2;M;5" fills the last row with size S and quantity 2, then
						' clones it with ec_riga+1 for size M and quantity 5.
						For i As Integer = k To strPart.Length - 1 Step 2
							If NTSCStr(dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_tctaglia")) <> "" Then
								'Aggiungo una riga
								dttEc.Rows.Add()
								dttEc.Rows(dttEc.Rows.Count - 1).ItemArray = dttEc.Rows(dttEc.Rows.Count - 2).ItemArray
								dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_riga") = NTSCInt(dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_riga")) + 1
							End If
							dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_tctaglia") = strPart(i).Trim
							dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_quant") = NTSCDec(strPart(i + 1).Trim.Replace(strDec, ","))
						Next
						ElaboraImportazione_ElaboraTipoRiga = True
				End Select
			Else
				lStart = 0
				'Tipo riga 1: non faccio niente
			End If
		Catch ex As Exception
			' Depending on GestErrorCallThrow, the error is either rethrown or only raised as a
			' remote event, in which case the function returns False.
			If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me,, oApp.InfoError))
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me,, oApp.InfoError)))
		End Try
	End Function
	''' <summary>
	''' Same search, with the phase fixed at 0; errors here are logged to the error file, not
	''' propagated.
	''' </summary>
	Public Overridable Sub ElaboraImportazione_RicercaArticolo(ByVal strTracciato() As String, ByVal strPart() As String, ByVal lStart As Integer, ByRef strArt As String, ByRef dBCQuant As Decimal, ByRef strBCUnmis As String, ByRef strDescr As String, ByRef strTaglia As String)
		Try
			ElaboraImportazione_RicercaArticolo(strTracciato, strPart, lStart, strArt, dBCQuant, strBCUnmis, strDescr, strTaglia, 0)
		Catch ex As Exception
			GestError(ex, Me,, oApp.InfoError, oApp.ErrorLogFile, True)
		End Try
	End Sub
	''' <summary>
	''' Resolves strArt, plus unit, quantity, phase and size when a barcode matches, from the first
	''' relevant layout field. A "D" in strArt marks a line to discard, with strDescr as its
	''' message.
	''' </summary>
	Public Overridable Sub ElaboraImportazione_RicercaArticolo(ByVal strTracciato() As String, ByVal strPart() As String, ByVal lStart As Integer, ByRef strArt As String, ByRef dBCQuant As Decimal, ByRef strBCUnmis As String, ByRef strDescr As String, ByRef strTaglia As String, ByRef nFase As Integer)
		Dim dttBarc As New DataTable
		Try
			Dim m_Args() As Object
			Dim methodInfo As System.Reflection.MethodInfo
			methodInfo = System.Reflection.MethodBase.GetCurrentMethod
			' The order here fixes the indexes read back below: 3 is strArt through 8 is nFase.
			m_Args = New Object() {strTracciato, strPart, lStart, strArt, dBCQuant, strBCUnmis, strDescr, strTaglia, nFase}
			Dim arrArgs As New ArrayList(m_Args)
			Dim ris As Object = Nothing
			' A custom implementation, when present, replaces the whole search; its by-ref results
			' come back through arrArgs by position.
			If CheckInvokeCustomFunction(CustomClass, Me, methodInfo, arrArgs, ris) Then
				strArt = NTSCStr(arrArgs(3))
				dBCQuant = NTSCDec(arrArgs(4))
				strBCUnmis = NTSCStr(arrArgs(5))
				strDescr = NTSCStr(arrArgs(6))
				strTaglia = NTSCStr(arrArgs(7))
				nFase = NTSCInt(arrArgs(8))
				Exit Try
			End If
			' Layout entries are checked in order, and the first whose three-letter prefix is art,
			' acf, bar or all decides and ends the loop. If there is none, the outputs stay empty
			' and nFase keeps its incoming value.
			For i As Integer = 0 To strTracciato.Length - 1
				strArt = ""
				dBCQuant = 0
				strBCUnmis = ""
				strDescr = ""
				strTaglia = ""
				Select Case strTracciato(i).Substring(0, 3)
					Case "art"
						ValidaCodiceArticolo(strPart(i + lStart).Trim, "", dttBarc)
						If dttBarc.Rows.Count = 0 Then
							LogWrite(oApp.Tr(Me, 129248817998684936, "Articolo |" & strPart(i + lStart).Trim & "| inesistente. Verrà scartato."), True)
							' CompletaDatiRiga recognises "D" and writes only the description for
							' that row.
							strArt = "D"
							strDescr = oApp.Tr(Me, 129812131961622905, "Articolo |" & strPart(i + lStart).Trim & "| non trovato.")
						Else
							strArt = strPart(i + lStart).Trim
						End If
						Exit For
					Case "acf"
						' The customer/supplier article code is mapped through the header account
						' et_conto.
						Dim cod As String = DirectCast(oCleComm, CLELBMENU).TrovaCodartDaCodarfo(strPart(i + lStart).Trim, NTSCInt(dttEt.Rows(0).Item("et_conto")), strDittaCorrente, "")
						If cod = "" Then
							LogWrite(oApp.Tr(Me, 129248818010091697, "Articolo cliente/fornitore |" & strPart(i + lStart).Trim & "| (conto |" & NTSCInt(dttEt.Rows(0).Item("et_conto")) & "|) non associato ad alcun articolo. Verrà scartato."), True)
							strArt = "D"
							strDescr = oApp.Tr(Me, 129812133094940965, "Articolo |" & strPart(i + lStart).Trim & "| non trovato.")
						Else
							strArt = cod
						End If
						Exit For
					Case "bar"
						' Only a barcode match also supplies unit, conversion quantity, phase and
						' size.
						oCldGsre.ValCodiceDb(strPart(i + lStart).Trim, strDittaCorrente, "BARCODE", "S", "", dttBarc)
						If dttBarc.Rows.Count = 0 Then
							LogWrite(oApp.Tr(Me, 129248818031030135, "Barcode |" & strPart(i + lStart).Trim & "| non trovato. Verrà scartato."), True)
							strArt = "D"
							strDescr = oApp.Tr(Me, 129812133121653217, "Articolo |" & strPart(i + lStart).Trim & "| non trovato.")
						Else
							strBCUnmis = NTSCStr(dttBarc.Rows(0).Item("bc_unmis"))
							dBCQuant = NTSCDec(dttBarc.Rows(0).Item("bc_quant"))
							strArt = NTSCStr(dttBarc.Rows(0).Item("bc_codart"))
							nFase = NTSCInt(dttBarc.Rows(0).Item("bc_fase"))
							strTaglia = NTSCStr(dttBarc.Rows(0).Item("bc_tagl"))
						End If
						Exit For
					' Tries the article code, then the customer/supplier code, then the barcode,
					' stopping at the first hit. Only when all three fail is the line marked "D".
					Case "all"
						ValidaCodiceArticolo(strPart(i + lStart).Trim, "", dttBarc)
						If dttBarc.Rows.Count = 0 Then
							Dim cod As String = DirectCast(oCleComm, CLELBMENU).TrovaCodartDaCodarfo(strPart(i + lStart).Trim, NTSCInt(dttEt.Rows(0).Item("et_conto")), strDittaCorrente, "")
							If cod = "" Then
								oCldGsre.ValCodiceDb(strPart(i + lStart).Trim, strDittaCorrente, "BARCODE", "S", "", dttBarc)
								If dttBarc.Rows.Count = 0 Then
									LogWrite(oApp.Tr(Me, 129248818063687848, "Articolo, Barcode o Art. C\F |" & strPart(i + lStart).Trim & "| non trovato. Verrà scartato."), True)
									strArt = "D"
									strDescr = oApp.Tr(Me, 129812133135243661, "Articolo |" & strPart(i + lStart).Trim & "| non trovato.")
								Else
									strBCUnmis = NTSCStr(dttBarc.Rows(0).Item("bc_unmis"))
									dBCQuant = NTSCDec(dttBarc.Rows(0).Item("bc_quant"))
									strArt = NTSCStr(dttBarc.Rows(0).Item("bc_codart"))
									nFase = NTSCInt(dttBarc.Rows(0).Item("bc_fase"))
									strTaglia = NTSCStr(dttBarc.Rows(0).Item("bc_tagl"))
									Exit For
								End If
							Else
								strArt = cod
								Exit For
							End If
						Else
							strArt = strPart(i + lStart).Trim
							Exit For
						End If
						Exit For
				End Select
			Next
		Catch ex As Exception
			If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me,, oApp.InfoError))
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me,, oApp.InfoError)))
		End Try
	End Sub
	Public Overridable Sub ElaboraImportazione_CompletaDatiRiga(ByVal strTracciato() As String, ByVal strPart() As String, ByVal lStart As Integer, ByVal strArt As String, ByVal strDescr As String, ByVal strDec As String, ByVal bRicPrz As Boolean, ByVal bRicScn As Boolean, ByVal bRicPrv As Boolean, ByVal strChiamante As String)
		Try
			ElaboraImportazione_CompletaDatiRiga(strTracciato, strPart, lStart, strArt, strDescr, strDec, bRicPrz, bRicScn, bRicPrv, strChiamante, 0, "")
		Catch ex As Exception
			GestError(ex, Me,, oApp.InfoError, oApp.ErrorLogFile, True)
		End Try
	End Sub
	''' <summary>
	''' Adds the imported line as the last row of dttEc: the article (or "D" with strDescr), phase
	''' and size, then the layout's fields "qta" quantity, "prz" price, "sco" first discount, "mat"
	''' serial and "tag" size (a fourth "-" part of the entry divides the value, as in
	''' "qta-Quantita-6-100"). Once the line is complete, bRicPrz, bRicScn and bRicPrv recalculate
	''' price, discounts and commissions from the commercial conditions; a price or discount read
	''' from the file is kept unless its recalculation is asked for.
	''' </summary>
	Public Overridable Sub ElaboraImportazione_CompletaDatiRiga(ByVal strTracciato() As String, ByVal strPart() As String, ByVal lStart As Integer, ByVal strArt As String, ByVal strDescr As String, ByVal strDec As String, ByVal bRicPrz As Boolean, ByVal bRicScn As Boolean, ByVal bRicPrv As Boolean, ByVal strChiamante As String, ByVal nFase As Integer, ByVal strTaglia As String)
		Dim dttArt As New DataTable
		Dim dtrEc As DataRow = Nothing
		Dim strValore As String
		Dim strMatric As String = ""
		Dim dValore As Decimal
		Dim dQuant As Decimal = 0, dPrezzo As Decimal = 0, dSconto As Decimal = 0
		Dim bQuant As Boolean = False, bPrezzo As Boolean = False, bSconto As Boolean = False
		Try
			' Each value is read at i+lStart with the separator swapped. When the entry has a
			' non-zero fourth "-" part, the value is divided by it: "1250" with divisor 100 gives
			' 12.5. A divisor of 0 leaves the value unchanged.
			For i As Integer = 0 To strTracciato.Length - 1
				strValore = strPart(i + lStart).Trim
				dValore = NTSCDec(strValore.Replace(strDec, ","))
				If strTracciato(i).Split("-"c).Length > 3 AndAlso NTSCDec(strTracciato(i).Split("-"c)(3)) <> 0 Then
					dValore = dValore / NTSCDec(strTracciato(i).Split("-"c)(3))
				End If
				' A blank field leaves the value the article gives.
				Select Case strTracciato(i).Substring(0, 3)
					Case "qta"
						' The flag remembers whether the field had text, so an empty field does
						' not overwrite the row with 0 further down.
						bQuant = strValore <> ""
						dQuant = dValore
					Case "prz"
						bPrezzo = strValore <> ""
						dPrezzo = dValore
					Case "sco"
						bSconto = strValore <> ""
						dSconto = dValore
					Case "mat"
						strMatric = strValore
					Case "tag"
						If strValore <> "" Then strTaglia = strValore
				End Select
			Next

			' The new row becomes the last one, the one that later type 2 and 3 records fill or
			' clone.
			dttEc.Rows.Add()
			dtrEc = dttEc.Rows(dttEc.Rows.Count - 1)
			dtrEc.Item("codditt") = "."
			dtrEc.Item("codditt") = strDittaCorrente
			dtrEc.Item("ec_codart") = strArt
			' An article not found is discarded: only its descriptive line stays.
			If strArt = "D" Then
				dtrEc.Item("ec_descr") = strDescr
				Exit Try
			End If
			If nFase <> 0 Then dtrEc.Item("ec_fase") = nFase
			If strTaglia.Trim <> "" Then dtrEc.Item("ec_tctaglia") = strTaglia.Trim
			' Written even when empty (the article leaves " "), so that a serial record that follows
			' fills this line before it clones it.
			dtrEc.Item("ec_matric") = strMatric
			' The quantity goes in after the article, which proposes its own.
			If bQuant Then dtrEc.Item("ec_quant") = dQuant

			' Recalculation needs the article's discount class ar_clascon, so nothing is
			' recalculated when the article lookup returns no row.
			If bRicPrz Or bRicScn Or bRicPrv Then
				ValidaCodiceArticolo(strArt, "", dttArt)
				If dttArt.Rows.Count > 0 Then SettaCondCommerciali(bRicPrz, bRicScn, bRicPrv, dtrEc, NTSCInt(dttArt.Rows(0).Item("ar_clascon")), nClscan, 0, False)
			End If
			' This runs after SettaCondCommerciali, so a price from the file is only kept when the
			' price is not being recalculated.
			If bPrezzo And Not bRicPrz Then
				' With et_scorpo "S" on the header, the file price goes to the VAT-inclusive field
				' ec_preziva; otherwise it goes to ec_prezzo.
				If NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "S" Then
					dtrEc.Item("ec_preziva") = dPrezzo
				Else
					dtrEc.Item("ec_prezzo") = dPrezzo
				End If
			End If
			If bSconto And Not bRicScn Then dtrEc.Item("ec_scont1") = dSconto
			' Called last, once article, quantity, price and discount are all in place on the row.
			SettaValoriRiga(dtrEc)
		Catch ex As Exception
			' A line that fails is taken out again, so a later size or serial record cannot clone it.
			If Not dtrEc Is Nothing AndAlso dtrEc.RowState <> DataRowState.Detached AndAlso dtrEc.RowState <> DataRowState.Deleted Then dtrEc.Delete()
			' As in the other methods, the error is either rethrown or only raised as a remote
			' event.
			If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me,, oApp.InfoError))
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me,, oApp.InfoError)))
		End Try
	End Sub
End Class
