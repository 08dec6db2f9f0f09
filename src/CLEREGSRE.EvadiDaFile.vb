Option Strict Off
Option Explicit On

Partial Public Class CLEREGSRE
	Inherits CLERECORE
	
	'---------------------------------------------------------------------------------------
	' Procedure : ElaboraImportazione_EvadiDaFile
	' DateTime  : 25/03/2009 08.56
	' Purpose   : evade un articolo per la quantità dello stesso (se multitaglia o no)
	'             partendo dal valore strTracciato = array contenente la struttura 
	'                                 strPart = riga di importazione da file (provenienza)
	'             lStart -> offset di partenza e quindi indice di cosa prendere
	'                         blocchi singola scelta:
	'            lStart = 1 se + campi con commessa ad inizio riga (ex corrugati)
	'            lStart = 0 se + campi senza commessa a inizio riga (ex arbor)
	'---------------------------------------------------------------------------------------
	Public Overridable Function ElaboraImportazione_EvadiDaFile(ByVal strTracciato() As String, ByVal strPart() As String, ByVal lStart As Integer, ByVal strArt As String, ByVal strBCUnmis As String, ByVal dBCQuant As Decimal, ByVal strDec As String, ByVal strTaglia As String) As Boolean
		Dim bInizio As Boolean = False
		Dim dQuant As Decimal = 1
		Dim drDaEvadere As DataRow() = Nothing
		Dim drSel As DataRow = Nothing
		Dim dLeft As Decimal = CDec(0)
		Dim NewRow As Boolean
		Dim nIndTag As Integer
		Dim strDaEva, strEva, strRes As String
		Dim strRifRig As String = ""
		Dim i As Integer = 0
		Try
			' A positive quantity from the caller overrides the quantity fields in the file.
			If dBCQuant > 0 Then
				'prima di spalmare l'articolo sull'ordine (non va date) adatto la quantità in modo da non
				'calcolarla ogni volta
				dQuant = dBCQuant
			Else
				For nIndTag = 0 To strTracciato.Length - 1
					If strTracciato(nIndTag).Substring(0, 3) = "qta" Then
						Try
							' The file value, with its decimal separator turned into a comma, is
							' divided by the fourth dash-separated part of the layout entry. If
							' several layout entries start with "qta", the last one wins. Every
							' layout entry needs at least 3 characters for the Substring.
							dQuant = CLN__STD.NTSCDec(strPart(nIndTag + lStart).Trim.Replace(strDec, ",")) / CLN__STD.NTSCDec(strTracciato(nIndTag).Split("-"c)(3))
						Catch Exce As Exception
							'il valore non è valido; non dovrebbe mai succedere ma ogni tanto capita di leggere cazzate
							'in queste casistiche le lascio inserire qualcosa senza farle andare alla malora e scrivo un log di attenzione.
							LogWrite(oApp.Tr(Me, 129249474664711062, "Valore '|" & strPart(nIndTag + lStart).Trim & "|' non valido per le quantità, verrà inserito 1."), True)
							' A bad value must not stop the import, so it becomes 1 and a warning
							' is logged.
							dQuant = 1
						End Try
					End If
				Next
			End If
			
			If strTaglia <> "" Then
				Dim dttTag As New DataTable
				' The size table comes from the first open line of this article that has one.
				' Failing that, it comes from the article master.
				drDaEvadere = dttRigheDaEvadere.Select("mo_codart = " & CLN__STD.CStrSQL(strArt) & " AND xx_codtagl IS NOT NULL")
				
				Dim nCodtagl As Integer = 0
				If drDaEvadere.Length > 0 Then
					nCodtagl = CLN__STD.NTSCInt(drDaEvadere(0).Item("xx_codtagl"))
				Else
					'non ho trovato il codice taglia nella tabella di evasione, verifico la taglia dell'articolo
					oCldGsre.ValCodiceDb(strArt, strDittaCorrente, "ARTICO", "S", "", dttTag, "", "", "")
					nCodtagl = CLN__STD.NTSCInt(dttTag.Rows(0).Item("ar_codtagl"))
				End If
				'ok; ora prendo il tracciato e cerco se c'è la taglia specifica
				oCldGsre.ValCodiceDb(nCodtagl.ToString, strDittaCorrente, "TABTAGL", "N", "", dttTag, "", "", "")
				
				' Size descriptions are compared exactly with strTaglia. The matching index picks
				' the column suffix.
				For i = 1 To 24
					If CLN__STD.NTSCStr(dttTag.Rows(0).Item("tb_dest" & strSuffisso00(i))) = strTaglia Then Exit For
				Next
				
				strEva = "mo_quaeva" & strSuffisso00(i)
				strDaEva = "xx_quadaeva" & strSuffisso00(i)
				strRes = "mo_quant" & strSuffisso00(i)
				
			Else
				strEva = "mo_quaeva"
				strDaEva = "xx_quadaeva"
				strRes = "mo_quant"
			End If
			
			
			'Filtro dei documenti in cui sono presenti gli articoli
			'da evadere
			Do While dQuant > 0
				'cerco l'articolo in elenco da evadere, cioè senza commessa (o comunque vuote... anomtesto)
				'ordinati per data consegna ....
				drDaEvadere = dttRigheDaEvadere.Select("mo_codart = " & CLN__STD.CStrSQL(strArt), "xx_datord ASC, xx_flevasdaeva DESC, mo_riga ASC")
				NewRow = True
				If drDaEvadere.Length > 0 Then
					For Each rRow As DataRow In drDaEvadere
						' A line is skipped only when it is already filled (to-evade equals
						' ordered minus evaded) and it is a real order line. Lines dated
						' 31/12/2099 are never skipped, so they take whatever is left.
						If CLN__STD.NTSCDec(rRow.Item(strDaEva)) = _
								(CLN__STD.NTSCDec(rRow.Item(strRes)) - CLN__STD.NTSCDec(rRow.Item(strEva))) AndAlso _
								CLN__STD.NTSCDate(rRow.Item("xx_datord")) <> New DateTime(2099, 12, 31) Then
							'riga libera, usata più in evasione che su residuo da evadere, oppure la data ordine non è valida.
							'non evado qua sto pezzo, così comunque verrà dopo l'altro articolo creato con la riga qua
							'sotto o il prossimo che sarà COMUNQUE nuovo.
						Else
							'sto articolo da inserire non è evaso e può accettare la ri considnazione
							drSel = rRow
							dLeft = CLN__STD.NTSCDec(drSel.Item(strDaEva))
							NewRow = False
							Exit For
						End If
					Next
					
					If Not NewRow Then
						'decido di aggiungere a quello preso ...
						If Not (dLeft + dQuant >= CLN__STD.NTSCDec(drSel.Item(strRes)) - CLN__STD.NTSCDec(drSel.Item(strEva)) AndAlso _
								CLN__STD.NTSCDate(drSel.Item("xx_datord")) <> New DateTime(2099, 12, 31)) Then
							'questo non è più gestibile
							drSel.Item(strDaEva) = dLeft + dQuant
							' Accepting at once keeps the row Unchanged, so these allocations
							' never show as pending edits. Select already sees the new value.
							drSel.AcceptChanges()
							dQuant = 0
						Else
							drSel.Item(strDaEva) = CLN__STD.NTSCDec(drSel.Item(strRes)) - CLN__STD.NTSCDec(drSel.Item(strEva))
							drSel.Item("xx_flevasdaeva") = "S"
							drSel.AcceptChanges()
							' The remainder goes through ArrDbl at 3 decimals before the loop
							' tests it again. Each pass either zeroes dQuant or lowers it by what
							' the chosen line absorbed.
							dQuant = _
								CLN__STD.ArrDbl(dQuant - (CLN__STD.NTSCDec(drSel.Item(strRes)) - CLN__STD.NTSCDec(drSel.Item(strEva)) - dLeft), 3)
						End If
					Else
						'era vuoto o buono nessuno .... nuovo record!!
						oCldGsre.ValCodiceDb(strArt, strDittaCorrente, "ARTICO", "S", strRifRig, Nothing, "", "", "")
						' Here i is 0 only when no size was given. Otherwise the size loop has set
						' it to at least 1, so i also tells which new-line variant to use.
						If i = 0 Then
							'caso senza taglia
							HlbcRigaNuova(strArt, 0, strRifRig, dQuant)
						Else
							'caso con taglia
							HlbcRigaNuovaTCO(strArt, 0, strRifRig, dQuant, strBCUnmis, strSuffisso00(i))
						End If
						dQuant = 0
					End If
				Else
					'era vuoto o buono nessuno .... nuovo record!!
					oCldGsre.ValCodiceDb(strArt, strDittaCorrente, "ARTICO", "S", strRifRig, Nothing, "", "", "")
					If i = 0 Then
						'caso senza taglia
						HlbcRigaNuova(strArt, 0, strRifRig, dQuant)
					Else
						'caso con taglia
						HlbcRigaNuovaTCO(strArt, 0, strRifRig, dQuant, strBCUnmis, strSuffisso00(i))
					End If
					dQuant = 0
				End If
				
			Loop
			
			ElaboraImportazione_EvadiDaFile = True
			
		Catch Exc As Exception
			If bInizio Then dttEc.Rows(dttEc.Rows.Count - 1).Delete()
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(Exc, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Exc, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
		
	End Function
	
	
	Public Overridable Function HlbcRigaNuova(ByVal strCodart As String, ByVal nFase As Integer, ByVal strDescr As String, ByVal dQtaBarre As Decimal) As Boolean
		Dim nAppoRiga As Integer = 0
		Dim dr As DataRow
		Try
			If dttRigheDaEvadere.Rows.Count = 0 Then
				nAppoRiga = 1
			Else
				' The new line number is the highest mo_riga plus 1, or 1 when the table is empty.
				nAppoRiga = CLN__STD.NTSCInt(dttRigheDaEvadere.Select("MAX(mo_riga) = mo_riga")(0).Item("mo_riga")) + 1
			End If
			dttRigheDaEvadere.Rows.Add()
			dr = dttRigheDaEvadere.Rows(dttRigheDaEvadere.Rows.Count - 1)
			dr.Item("mo_codart") = strCodart
			dr.Item("mo_fase") = nFase
			dr.Item("mo_quant") = dQtaBarre
			dr.Item("mo_descr") = strDescr
			dr.Item("xx_quadaeva") = dQtaBarre
			dr.Item("xx_flevasdaeva") = "C"
			' The 31/12/2099 date marks a line created here rather than read from an order.
			' ElaboraImportazione_EvadiDaFile checks this date to keep adding to the line without
			' a cap.
			dr.Item("xx_datord") = New Date(2099, 12, 31)
			dr.Item("mo_datcons") = New Date(2099, 12, 31)
			dr.Item("mo_tipork") = " "
			dr.Item("mo_anno") = 0
			dr.Item("mo_serie") = " "
			dr.Item("mo_numord") = 0
			dr.Item("mo_riga") = nAppoRiga
			dr.Item("mo_quaeva") = 0
			dr.Item("xx_qtares") = 0
			dr.AcceptChanges()
			dr = Nothing
			HlbcRigaNuova = True
		Catch Exc As Exception
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(Exc, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Exc, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Function
	
	
	Public Overridable Function HlbcRigaNuovaTCO(ByVal strCodart As String, ByVal nFase As Integer, ByVal strDescr As String, ByVal dQtaBarre As Decimal, ByVal strUnMis As String, ByVal strIndiceTaglia As String) As Boolean
		Dim nAppoRiga As Integer = 0
		Dim dr As DataRow
		Try
			If dttRigheDaEvadere.Rows.Count = 0 Then
				nAppoRiga = 1
			Else
				nAppoRiga = CLN__STD.NTSCInt(dttRigheDaEvadere.Select("MAX(mo_riga) = mo_riga")(0).Item("mo_riga")) + 1
			End If
			dttRigheDaEvadere.Rows.Add()
			dr = dttRigheDaEvadere.Rows(dttRigheDaEvadere.Rows.Count - 1)
			dr.Item("mo_codart") = strCodart
			dr.Item("mo_fase") = nFase
			dr.Item("mo_quant") = dQtaBarre
			dr.Item("mo_descr") = strDescr
			dr.Item("mo_unmis") = strUnMis
			dr.Item("xx_quadaeva") = dQtaBarre
			dr.Item("xx_flevasdaeva") = "C"
			dr.Item("xx_datord") = New Date(2099, 12, 31)
			dr.Item("mo_datcons") = New Date(2099, 12, 31)
			dr.Item("mo_tipork") = " "
			dr.Item("mo_anno") = 0
			dr.Item("mo_serie") = " "
			dr.Item("mo_numord") = 0
			dr.Item("mo_riga") = nAppoRiga
			dr.Item("mo_quaeva") = 0
			'non importa la quantità solo la possibilità che ci sia qualcosa da evadere
			dr.Item("xx_qtares") = 0
			
			' ora imposto la quantità della taglia a 9999
			' in pratica qualsiasi cosa ci stia dentro...
			dttRigheDaEvadere.Rows(dttRigheDaEvadere.Rows.Count - 1).Item("mo_quant" & strIndiceTaglia) = 9999
			dttRigheDaEvadere.Rows(dttRigheDaEvadere.Rows.Count - 1).Item("xx_quadaeva" & strIndiceTaglia) = dQtaBarre
			
			dr.AcceptChanges()
			dr = Nothing
			HlbcRigaNuovaTCO = True
		Catch Exc As Exception
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(Exc, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Exc, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Function
	
	'---------------------------------------------------------------------------------------
	' Procedure : ImportaDaLista
	Public Overridable Function ImportaDaLista(ByVal lLista As Integer, ByVal bCancella As Boolean) As Boolean
		Dim rDat As DataRow
		Dim dttLista As New DataTable
		Try
			
			If Not oCldGsre.ArticoliInListaSelezionata(strDittaCorrente, lLista, dttLista) Then
				Return False
			End If
			If dttLista.Rows.Count = 0 Then
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129303030435377450, "La lista selezionata non contiene articoli.")))
				Return False
			End If
			
			For Each rDat In dttLista.Rows
				dttEc.Rows.Add()
				dttEc.Rows(dttEc.Rows.Count - 1).Item("codditt") = "."
				dttEc.Rows(dttEc.Rows.Count - 1).Item("codditt") = strDittaCorrente
				dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_codart") = rDat.Item("lsa_codart")
				If CLN__STD.NTSCStr(dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_codart")).Trim = "" Then
					' For an Added row, RejectChanges removes it, so list items with a blank
					' article code are dropped.
					dttEc.Rows(dttEc.Rows.Count - 1).RejectChanges()
				Else
					dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_fase") = rDat.Item("lsa_fase")
					dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_quant") = rDat.Item("lsa_esist")
					dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_commeca") = rDat.Item("lsa_commeca")
					dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_lotto") = rDat.Item("lsa_lotto")
					dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_ubicaz") = rDat.Item("lsa_ubicaz")
					dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_matric") = rDat.Item("lsa_matric")
					dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_tcindtagl") = rDat.Item("lsa_tcindtagl")
					dttEc.Rows(dttEc.Rows.Count - 1).Item("ec_tctaglia") = rDat.Item("lsa_tctaglia")
				End If
				rDat = Nothing
			Next
			
			If bCancella Then
				' The list is deleted only after every item has been copied without error.
				oCldGsre.CancellaLista(strDittaCorrente, lLista)
			End If
			
			Return True
		Catch Exc As Exception
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(Exc, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Exc, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Function

End Class
