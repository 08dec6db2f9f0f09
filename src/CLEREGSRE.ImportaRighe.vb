' Applies keypad command strings to a document row, completes and saves a document opened for
' import/export, and imports rows from a text file. ImportaRighe reads the file one line at a
' time. Its layout comes from the strImport array or from a "BUSTRACCIATO: " header line. Each
' line goes to ImportaRighe_PreparaDati, which turns fixed-width lines into "§"-separated ones
' before ElaboraImportazione splits them and routes them. Errors either rethrow as NTSException
' when GestErrorCallThrow says so, or are raised as a remote event, and the function then returns
' its default value (False or 0).
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Diagnostics
Imports System.IO
Imports SytaVan.CLN__STD
Imports SytaVan.CLDGPOS
Imports SytaVan.CLDREGSRE

Partial Public Class CLEREGSRE
	Inherits CLERECORE


	''' <summary>
	''' Scans strComandiTestierino one character at a time, collecting non-command characters in
	''' strTemp as a number that the next command letter uses. For example "3X10S" multiplies colli
	''' (or quant) by 3, then sets ec_scont1 to 10. Digits left over after the last command are
	''' dropped. The command string is cleared and "MOSCOMTAS" is raised only when the loop finishes
	''' without an exception.
	''' </summary>
	Public Overridable Sub ApplicaComandiTastierino(ByVal dtrRow As DataRow)
		Dim strTemp As String = ""
		Dim chrChr As Char
		Try
			If strComandiTestierino.Trim = "" Then
				Exit Sub
			End If

			For Each chrChr In strComandiTestierino
				Select Case chrChr
					Case "X"c
						Dim d_Colli As Decimal = ElaboraNumeroTastierino(strTemp)
						' ElaboraNumeroTastierino has already cleared strTemp, so an invalid or
						' empty number discards its digits and the command does nothing.
						If d_Colli = 0 Then
							Exit Select
						End If
						' With colli at zero the quantity is multiplied instead: colli 0, quant 5
						' and "2X" give quant 10, while colli 4 gives colli 8.
						If CLN__STD.NTSCDec(dtrRow.Item("ec_colli")) = 0 Then
							dtrRow.Item("ec_quant") = CLN__STD.NTSCDec(dtrRow.Item("ec_quant")) * d_Colli
						Else
							dtrRow.Item("ec_colli") = CLN__STD.NTSCDec(dtrRow.Item("ec_colli")) * d_Colli
						End If
					Case "-"c
						Dim d_sconto As Decimal = ElaboraNumeroTastierino(strTemp)
						If d_sconto = 0 Then
							Exit Select
						End If
						dtrRow.Item("ec_scontv") = d_sconto
					Case "S"c
						Dim d_s1 As Decimal = ElaboraNumeroTastierino(strTemp)
						' A number that starts with "-" cannot reach here, since "-" is itself a
						' command, so only 0 and values above 100 need rejecting.
						If d_s1 = 0 OrElse d_s1 > 100 Then
							Exit Select
						End If
						dtrRow.Item("ec_scont1") = d_s1
					Case "M"c
						Dim d_m1 As Decimal = ElaboraNumeroTastierino(strTemp)
						If d_m1 = 0 OrElse d_m1 > 100 Then
							Exit Select
						End If
						' "M" writes the same field as "S" but stores the negated value, so "5M"
						' gives -5.
						dtrRow.Item("ec_scont1") = -d_m1
					Case Else
						strTemp = strTemp & CStr(chrChr)
				End Select
			Next
			strComandiTestierino = ""
			ThrowRemoteEvent(New NTSEventArgs("MOSCOMTAS", ""))
		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
		End Try
	End Sub

	''' <summary>
	''' Swaps "." for "," and then converts. Empty input, input longer than 9 characters and
	''' non-numeric input return 0. The Finally block clears the caller's ByRef buffer on every
	''' path, which is why each keypad command starts with an empty strTemp.
	''' </summary>
	Public Overridable Function ElaboraNumeroTastierino(ByRef strNumero As String) As Decimal
		Try
			Try
				strNumero = strNumero.Replace(".", ",")
				If strNumero.Length = 0 OrElse strNumero.Length > 9 OrElse (Not IsNumeric(strNumero)) Then
					Return 0
				End If
				Return NTSCDec(strNumero)
			Catch Err As Exception
				If GestErrorCallThrow() Then
					Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
				End If
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End Try
		Finally
			strNumero = ""
		End Try
	End Function

	''' <summary>
	''' Sets the current company first, because the module flags below and LeggiOpzioniRegistro
	''' depend on it. The steps then run in order: open the document, check the header, check the
	''' import/export data, set row values, compute promotions and save with SalvaComanda("S"). The
	''' first step that fails returns False, and nothing is saved.
	''' </summary>
	Public Overridable Function NuovoDocDaImportExport(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
		Dim dtsDocu As New DataSet, dtrTmp As DataRow
		Try
			strDittaCorrente = strDitta
			bModGPE = (8192 And ModuliSupDittaDitt(strDittaCorrente)) <> 0
			bModTCO = (4 And ModuliExtDittaDitt(strDittaCorrente)) <> 0
			bModLEX = (32768 And ModuliExtDittaDitt(strDittaCorrente)) <> 0
			bModExtMGE = (4096 And ModuliExtDittaDitt(strDittaCorrente)) <> 0
			bModRME = (4 And ModuliSupDittaDitt(strDittaCorrente)) <> 0
			bModCRM = (32 And ModuliExtDittaDitt(strDittaCorrente)) <> 0
			bModCAE = (128 And ModuliSupDittaDitt(strDittaCorrente)) <> 0
			bModCI = (128 And ModuliDittaDitt(strDittaCorrente)) <> 0
			' bModOR is true when either of the two bits is set.
			bModOR = ((2 And ModuliDittaDitt(strDittaCorrente)) <> 0) Or ((2048 And ModuliExtDittaDitt(strDittaCorrente)) <> 0)
			LeggiOpzioniRegistro()
			If Not ApriDocu(strTipoDoc, nAnno, strSerie, lNumdoc, dtsDocu) Then
				Return False
			End If
			' An empty TESTA table stops the process before any row is touched.
			If dtsDocu.Tables("TESTA").Rows.Count = 0 Then
				Return False
			End If

			If Not OkTestata() Then
				Return False
			End If
			If Not CheckDatiImportExport() Then
				Return False
			End If
			' CheckDatiImportExport has just ensured et_codrepc is non-blank and found in TABREPC.
			strNomePc = CLN__STD.NTSCStr(dttEt.Rows(0).Item("et_codrepc"))
			'Settiamo i valori
			For Each dtrTmp In dttEc.Rows
				SettaValoriRiga(dtrTmp)
			Next

			If Not CalcolaPromozioni(True, True) Then
				Return False
			End If
			' bNoModifica is reset just before SalvaComanda is called.
			bNoModifica = False

			Return SalvaComanda("S")

		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))

		End Try
	End Function

	''' <summary>
	''' Checks run in order and the first failure raises its message and returns False. When dttEtc
	''' has a row, its tm_retail decides the first check; otherwise et_retail of the header decides.
	''' Then the et_codrepc code must be non-blank and validated against TABREPC. Reads
	''' dttEt.Rows(0), so the header row must exist.
	''' </summary>
	Public Overridable Function CheckDatiImportExport() As Boolean
		Try
			If dttEtc.Rows.Count > 0 AndAlso CLN__STD.NTSCStr(dttEtc.Rows(0).Item("tm_retail")) = "N" Then
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130310687978457656, "Il documento non è codificato come documento GPV")))
				Return False
			ElseIf dttEtc.Rows.Count = 0 AndAlso CLN__STD.NTSCStr(dttEt.Rows(0).Item("et_retail")) = "N" Then
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130465393139113783, "L'ordine non è codificato come documento GPV")))
				Return False
			ElseIf CLN__STD.NTSCStr(dttEt.Rows(0).Item("et_codrepc")).Trim = "" Then
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130310690426454587, "Non è stato indicato il punto cassa. Operazione non possibile.")))
				Return False
			ElseIf Not oCldGsre.ValCodiceDb(CLN__STD.NTSCStr(dttEt.Rows(0).Item("et_codrepc")), strDittaCorrente, "TABREPC", "S", "", Nothing, "", "", "") Then
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130310691877868027, "Il punto cassa non è valido.")))
				Return False
			End If
			Return True

		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			' Leaving the Try here makes the function return its default False.
			Exit Try
		End Try
	End Function

	''' <summary>
	''' strImport holds the settings by position. Index 0 turns on delete-and-run, 1 is the program
	''' to run, 2 hides its window, 3 is the file path, 4 deletes the file after import and 5 skips
	''' a first line. Indexes 6-8 are flags for ElaboraImportazione, 10 is "F" for fixed width, 11
	''' and 12 are the field and decimal separators, 14-18 are fixed widths, and the last element is
	''' the "$"-separated layout or "NOCFG".
	''' </summary>
	Public Overridable Function ImportaRighe(ByVal strImport As String(), ByVal strChiamante As String) As Boolean
		Try
			bInImportaDaFile = True
			LogStart("BSREGSRE", "Importazione righe")
			' A value that does not convert to Boolean throws, and the outer Catch handles it.
			If CType(strImport(0), Boolean) Then
				'Cancella il file di import
				Try
					' The old file is removed before the program runs, so any file found
					' afterwards is a fresh one. File.Delete does not throw when the file is
					' absent.
					System.IO.File.Delete(strImport(3))
				Catch Err As Exception
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128571303239218750, "Impossibile cancellare il file '|" & strImport(3) & "|' prima della acquisizione. Errore: ") & vbCrLf & Err.Message))
					Return False
				End Try
				'Apre la shell configurata
				If strImport(1).Trim <> "" Then
					Try
						Dim pShell As Process = New Process()
						If CType(strImport(2), Boolean) Then
							pShell.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
						End If
						pShell.StartInfo.FileName = strImport(1)
						pShell.StartInfo.UseShellExecute = True
						pShell.Start()
						' Blocks until the program ends, so the file is read only after it has
						' been written.
						pShell.WaitForExit()
					Catch Err As Exception
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129249491468377746, "Errore durante l'esecuzione della Shell '|" & strImport(1) & "|'. Errore: ") & vbCrLf & Err.Message))
						Return False
					End Try
				End If
			End If
			'Apre il file da importare
			If Not System.IO.File.Exists(strImport(3)) Then
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129248817897117886, "File da importare '|" & strImport(3) & "|' non trovato. Impossibile continuare.")))
				Return False
			End If
			Dim sr As New StreamReader(strImport(3))
			Dim strRiga As String = sr.ReadLine
			If strRiga Is Nothing Then
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129702269321069536, "Il file da importare è vuoto!")))
				Return False
			End If
			'Determina il tracciato
			Dim bFiltro As Boolean = CType(IIf(strImport(10) = "F", True, False), Boolean)
			Dim strSeparator As String = Left(strImport(11), 1)
			Dim strTracciato As String() = strImport(strImport.Length - 1).Split("$"c)
			Dim strSepDec As String = Left(strImport(12), 1)
			Dim bIsEan128 As Boolean = CType(strImport(13), Boolean)
			Dim lTaglia As Integer = CLN__STD.NTSCInt(strImport(14))
			Dim lMatric As Integer = CLN__STD.NTSCInt(strImport(15))
			Dim bTipoRiga As Boolean = CType(strImport(16), Boolean)
			Dim lQtaTaglia As Integer = CLN__STD.NTSCInt(strImport(17))
			Dim lQtaMatric As Integer = CLN__STD.NTSCInt(strImport(18))
			Dim bRicPrz As Boolean = CType(strImport(19), Boolean)
			Dim bChangeCfg As Boolean
			' A header such as "BUSTRACCIATO: F|;|True|2|10|True|3|5|False|A-1-5$B-6-3" overrides
			' every setting: fixed width, separator ";", widths 2/10/3/5, and the layout from its
			' last "|" field. The decimal separator is then forced to ",", whatever strImport(12)
			' says.
			If strRiga.Length > "BUSTRACCIATO: ".Length Then
				If strRiga.Substring(0, "BUSTRACCIATO: ".Length) = "BUSTRACCIATO: " Then
					bChangeCfg = True
					Dim strTemp() As String = strRiga.Substring("BUSTRACCIATO: ".Length).Split("|"c)
					bFiltro = CType(IIf(strTemp(0) = "F", True, False), Boolean)
					strSeparator = strTemp(1)
					strSepDec = ","
					strTracciato = strTemp(strTemp.Length - 1).Split("$"c)
					bIsEan128 = CType(strTemp(2), Boolean)
					lTaglia = CLN__STD.NTSCInt(strTemp(3))
					lMatric = CLN__STD.NTSCInt(strTemp(4))
					bTipoRiga = CType(strTemp(5), Boolean)
					lQtaTaglia = CLN__STD.NTSCInt(strTemp(6))
					lQtaMatric = CLN__STD.NTSCInt(strTemp(7))
					bRicPrz = CType(strTemp(8), Boolean)
				End If
			End If
			'Evita il rischio di importare un file senza tracciato
			If Not bChangeCfg And strImport(strImport.Length - 1) = "NOCFG" Then
				'Non c'è configurazione
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129489867302812500, "Importazione non configurata.")))
				Return False
			End If
			' With a header or a skip-first-line setting, the line read here becomes the first
			' data line; otherwise the line read above is already data.
			If bChangeCfg Or CType(strImport(5), Boolean) Then
				'Legge la prima riga
				strRiga = sr.ReadLine
				If strRiga Is Nothing Then
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129702271249350786, "Il file da importare non contiene righe!")))
					Return False
				End If
			End If
			bInCalcoloPromo = True
			'Importa le righe
			ImportaRighe_PreparaDati(strImport, strTracciato, bFiltro, bTipoRiga, strRiga, strSeparator, strSepDec, lTaglia, lQtaTaglia, lMatric, lQtaMatric, strChiamante)
			Do While Not sr.EndOfStream
				strRiga = sr.ReadLine
				ImportaRighe_PreparaDati(strImport, strTracciato, bFiltro, bTipoRiga, strRiga, strSeparator, strSepDec, lTaglia, lQtaTaglia, lMatric, lQtaMatric, strChiamante)
			Loop

			sr.Close()
			If CType(strImport(4), Boolean) Then
				'Cancella il file di import
				System.IO.File.Delete(strImport(3))
			End If

			Return True
		Catch Errore As Exception
			' The generic layout-mismatch message is raised before the usual error handling.
			ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129707621998563014, "Si è verificato un errore durante l'importazione." & vbCrLf & "L'errore potrebbe essere causato dal file da importare che non corrisponde con il tracciato impostato")))
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Errore, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(Errore, Me, "", oApp.InfoError, "", False)))
		Finally
			' Runs on every exit path: the import flags are cleared, then promotions are
			' recalculated once for all imported rows, even after a failure.
			LogStop()
			bInImportaDaFile = False
			bInCalcoloPromo = False
			CalcolaPromozioni()
		End Try
	End Function

	''' <summary>
	''' For fixed-width input this builds a "§"-separated line. When bTipoRiga is set, the first
	''' character is the record type and is kept as the first field: "1" cuts fields by the layout
	''' widths, "2" reads code and quantity, and "3" reads repeated size/quantity pairs. Without a
	''' record type, layout fields start at position 0.
	''' </summary>
	Public Overridable Function ImportaRighe_PreparaDati(ByVal strImport As String(), ByVal strRighe As String(), ByVal bFixed As Boolean, ByVal bTipoRiga As Boolean, ByVal strFile As String, ByVal strSep As String, ByVal strSepDec As String, ByVal lTaglia As Integer, ByVal lQtaTaglia As Integer, ByVal lMatric As Integer, ByVal lQtaMatric As Integer, ByVal strChiamante As String) As Boolean
		Try
			If bFixed Then
				Dim strWrk As String
				If bTipoRiga Then
					Select Case strFile.Chars(0)
						Case "1"c
							'Descrizione
							Dim lPos As Integer = 1
							strWrk = "1§"
							Dim i As Integer
							Dim lLen As Integer
							' The width is the third "-" part of each layout item. With layout
							' "A-1-5$B-6-3", "1ABCDE123" becomes "1§ABCDE§123". A field that
							' reaches the end of the line takes the rest of it.
							For i = 0 To strRighe.Length - 1
								lLen = CLN__STD.NTSCInt(strRighe(i).Split("-"c)(2))
								If lPos + lLen < strFile.Length Then
									strWrk &= strFile.Substring(lPos, lLen) & "§"
								Else
									strWrk &= strFile.Substring(lPos) & "§"
								End If
								lPos += lLen
							Next
							strWrk = strWrk.Remove(strWrk.Length - 1, 1)
						Case "2"c
							'Matricola
							strWrk = "2§" & strFile.Substring(1, lMatric) & "§" & strFile.Substring(lMatric + 1, lQtaMatric)
						Case "3"c
							'Taglia
							Dim lPos As Integer = 1
							strWrk = "3§"
							' With lTaglia 2 and lQtaTaglia 3, "3S 005M 010" becomes "3§S §005§M
							' §010", and pairs are read while lPos is below Length-1.
							Do While lPos < strFile.Length - 1
								strWrk &= strFile.Substring(lPos, lTaglia) & "§" & strFile.Substring(lPos + lTaglia, lQtaTaglia) & "§"
								lPos += lTaglia + lQtaTaglia
							Loop
							strWrk = strWrk.Remove(strWrk.Length - 1, 1)
						Case Else
							'non possibile
							strWrk = ""
					End Select
				Else
					'Misure
					Dim lPos As Integer = 0
					strWrk = ""
					Dim i As Integer
					Dim lLen As Integer
					For i = 0 To strRighe.Length - 1
						lLen = CLN__STD.NTSCInt(strRighe(i).Split("-"c)(2))
						If lPos + lLen < strFile.Length Then
							strWrk &= strFile.Substring(lPos, lLen) & "§"
						Else
							strWrk &= strFile.Substring(lPos) & "§"
						End If
						lPos += lLen
					Next
					strWrk = strWrk.Remove(strWrk.Length - 1, 1)
				End If
				' Fixed-width lines are handed on split by "§", so ElaboraImportazione treats them
				' like delimited lines.
				strFile = strWrk
				strSep = "§"
			End If
			' Returns True even when ElaboraImportazione returns False.
			ElaboraImportazione(strFile, strSep, strSepDec, strRighe, bTipoRiga, CType(strImport(6), Boolean), CType(strImport(7), Boolean), CType(strImport(8), Boolean), strChiamante)
			Return True
		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
		End Try
	End Function

	''' <summary>
	''' Splits the line on the first character of strSep. For callers other than "EVADI_DA_FILE",
	''' ElaboraImportazione_ElaboraTipoRiga may handle the line completely, and the method returns
	''' True at once. Otherwise the field count is checked, the article is looked up, and the line
	''' goes to EvadiDaFile for "EVADI_DA_FILE" or to CompletaDatiRiga for any other caller.
	''' </summary>
	Public Overridable Function ElaboraImportazione(ByVal strRiga As String, ByVal strSep As String, ByVal strDec As String, ByVal strTracciato As String(), ByVal bTipoRiga As Boolean, ByVal bRicPrz As Boolean, ByVal bRicScn As Boolean, ByVal bRicPrv As Boolean, ByVal strChiamante As String) As Boolean
		Try
			Dim strCodArt As String = "", nQuant As Decimal = 0, strTipoRecord As String = "", strMatKey As String = "", strValori As String = ""
			Dim strRiga_Splittata As String()
			Dim nIdRiga As Integer, nLenTrac As Integer
			strRiga_Splittata = strRiga.Split(CChar(strSep))

			If strChiamante <> "EVADI_DA_FILE" Then
				If ElaboraImportazione_ElaboraTipoRiga(strRiga_Splittata, strDec, nIdRiga, bTipoRiga) Then
					Return True
				End If
			End If

			' A record-type line has one extra leading field: a 3-item layout needs 3 fields
			' without the type and 4 with it.
			If (strRiga_Splittata.Length <> strTracciato.Length And Not bTipoRiga) _
				Or (strRiga_Splittata.Length - 1 <> strTracciato.Length And bTipoRiga) Then
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129248667436327086, "Il tracciato non corrisponde con il formato della riga da importare. Elaborazione annullata.")))
				Return False
			End If

			ElaboraImportazione_RicercaArticolo(strTracciato, strRiga_Splittata, nIdRiga, strCodArt, nQuant, strTipoRecord, strValori, strMatKey, nLenTrac)

			'Completa riga
			Select Case strChiamante
				Case "EVADI_DA_FILE"
					ElaboraImportazione_EvadiDaFile(strTracciato, strRiga_Splittata, nIdRiga, strCodArt, strTipoRecord, nQuant, strDec, strMatKey)

				Case Else
					ElaboraImportazione_CompletaDatiRiga(strTracciato, strRiga_Splittata, nIdRiga, strCodArt, strValori, strDec, bRicPrz, bRicScn, bRicPrv, strChiamante, nLenTrac, strMatKey)

			End Select

			Return True
		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
		End Try
	End Function

End Class
