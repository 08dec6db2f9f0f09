Imports System.IO

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLN_DATI
Imports SytaVan.CLE_DATI
Imports SytaVan.CLE__APP
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Threading
Imports System.Collections

Partial Public Class CLEREGSRE
	Inherits CLERECORE

#Region " Metodi per la stampa Registratore di cassa - GENERA FILE"

	''' <summary>
	''' Processo principale per la generazione dello scontrino 
	''' </summary>
	Public Overridable Function FileRegcassa(ByVal bScontrino As Boolean, ByVal bNoFisc As Boolean) As Boolean


		Dim strTmErrore As String

		Dim lTmProfilo As Integer
		Dim strTmMasTipo As String
		Dim strTmMasterilpa As String
		Dim strTmDtamas As String
		Dim lTmCodmas As Integer
		Dim strTmDesmas As String
		Dim strTmPiva As String
		Dim strTmCodfis As String
		Dim strTmComando As String
		Dim bTmGestioneFile As Boolean
		Dim bTmScontodoc2Val As Boolean
		Dim bTmTotdoc2Netto As Boolean
		Dim bTmDescpagamento As Boolean
		Dim strTmDirFile As String
		Dim strFile As String
		Dim bEsponiResto As Boolean

		Dim lTmTimeOut As Integer
		Dim strTmSql As String
		Dim oTmBeIeImex As CLEIEIMEX
		Dim oTmParams As ArrayList

		Try


			'Se non porrto lo scontrino di chiusura allore uscita.
			If bScontrino = False AndAlso bNoFisc = False Then Return True

			'Ulteriori casistiche relative al tipo di documento.
			'la parte fiscale non è prevista per le note add.
			'Non ci sono gestioni particolari per gli altri documenti che stampano lo scontrino di chiusura.
			'Per ora è prevista solo la generazione del file.
			'Se prevedesse altro allore svilippare in custom.


			Dim rVrRic As Object = Nothing
			' The parameters are packed in the same order as the method signature for the custom
			' override.
			oTmParams = New ArrayList(New Object() {bScontrino, bNoFisc})


			'20150224 - custom
			If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), oTmParams, rVrRic) = True Then
				Return CBool(rVrRic)
			End If


			' Documents with et_scorpo = "N" produce nothing and still report success.
			If CLN__STD.NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "N" Then Return True

			'Recupero dati del registratore di cassa.
			Me.GetRegistratoreCassa()
			If dttRegistratore.Rows.Count = 0 Then
				Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129445959392561335, "Non è stato configurato il registratore di cassa collegato al compunter.")))
				Return False
			End If

			With dttRegistratore.Rows(0)
				lTmProfilo = CLN__STD.NTSCInt(.Item("tb_profilo"))
				strTmMasTipo = CLN__STD.NTSCStr(.Item("tb_tabellain"))
				strTmMasterilpa = CLN__STD.NTSCStr(.Item("tb_tabellaou"))

				strTmDirFile = CLN__STD.NTSCStr(.Item("tb_dirfile"))
				lTmTimeOut = CLN__STD.NTSCInt(.Item("tb_timeout"))
				strTmComando = CLN__STD.NTSCStr(.Item("tb_comando"))
				bTmGestioneFile = CLN__STD.NTSCStr(.Item("tb_sagenfile")) = "S"
				strFile = CLN__STD.NTSCStr(.Item("tb_sanomefile"))
				bTmScontodoc2Val = CLN__STD.NTSCStr(.Item("tb_sascval")) = "S"
				bTmTotdoc2Netto = CLN__STD.NTSCStr(.Item("tb_saesvalnet")) = "S"
				bTmDescpagamento = CLN__STD.NTSCStr(.Item("tb_saestppag")) = "S"
				bEsponiResto = CLN__STD.NTSCStr(.Item("tb_saesresto")) = "S"
			End With

			' Profile and table names are required only when the export profile is used, meaning
			' no direct file generation.
			If (lTmProfilo = 0 Or Trim(strTmMasTipo) = "" Or Trim(strTmMasterilpa) = "") And bTmGestioneFile = False Then
				Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128693039537968750, "Mancano informazioni nella configurazione del registratore di cassa.")))
				Return False
			End If


			If bTmGestioneFile = True Then


				' The fiscal file is written before the command runs, so the command can pick it
				' up.
				If bScontrino = True Then
					If Not GeneraFileSarema(strTmDirFile, strFile, dttEt.Rows(0).Item("et_tipork").ToString(), CLN__STD.NTSCInt(dttEt.Rows(0).Item("et_anno")), dttEt.Rows(0).Item("et_serie").ToString(), CLN__STD.NTSCInt(dttEt.Rows(0).Item("et_numcom")), bEsponiResto, bTmScontodoc2Val, bTmTotdoc2Netto, bTmDescpagamento, dttRegistratore, False) Then Return False
				End If


			Else

				'Processo di importazione - Gestione caricamento programma.
				strTmSql = oCldGsre.GetWhereStampaRegCassa(strDittaCorrente, dttEt.Rows(0).Item("et_tipork").ToString(), CLN__STD.NTSCInt(dttEt.Rows(0).Item("et_anno")), dttEt.Rows(0).Item("et_serie").ToString(), CLN__STD.NTSCInt(dttEt.Rows(0).Item("et_numcom")))

				strTmErrore = ""
				If Not CLN__STD.NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BEVEBOLL", "BEIEIMEX", oTmBeIeImex, strTmErrore, False, "", "") Then
					Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128722560569218750, "ERRORE in fase di creazione Entity 'BEIEIMEX'. Errore:" + vbCrLf + "|" + strTmErrore + "|")))
					Return False
				End If
				With oTmBeIeImex
					.Init(oApp, oCleComm.oScriptE, oCleComm, "", False, "", "")
					CType(oTmBeIeImex, CLE__BASN).strDittaCorrente = strDittaCorrente 'SERVER
					AddHandler CType(oTmBeIeImex, CLE__BASN).RemoteEvent, New NTSEventHandler(AddressOf BeIeImex_GestisciEventiEntity)
					' The same where clause is passed in both query positions.
					If Not .Esegui(lTmProfilo, strTmMasTipo, strTmMasterilpa, strTmDirFile, strTmSql, 0, "", 0, "", strTmSql) Then
						Return False
					End If
				End With
			End If

			If Not (strTmComando.Trim = "") Then
				Try
					' The command is not run here. It is passed to the caller as a PROCESSST
					' event, and any failure is reported as a message, not as a return value.
					Call ThrowRemoteEvent(New NTSEventArgs("PROCESSST", strTmComando))
				Catch ex As Exception
					Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128693052021718750, "Errore durante l'esecuzione della Shell |" + strTmComando + "|")))
				End Try
			End If

			' The receipt check runs only after the command, so it can read the result of the
			' print.
			If bScontrino Then
				'Determino lo scontrino emesso dalla tabella saschfiscale (anno/serie/numdoc).
				Call VerificaScontrinoStampato(dttRegistratore, dttEt.Copy)
			End If

			' The non-fiscal file is written last, after the command and the check, so when both
			' are requested the fiscal receipt comes first.
			If bTmGestioneFile AndAlso bNoFisc Then
				If Not GeneraFileSarema(strTmDirFile, strFile, dttEt.Rows(0).Item("et_tipork").ToString(), CLN__STD.NTSCInt(dttEt.Rows(0).Item("et_anno")), dttEt.Rows(0).Item("et_serie").ToString(), CLN__STD.NTSCInt(dttEt.Rows(0).Item("et_numcom")), bEsponiResto, bTmScontodoc2Val, bTmTotdoc2Netto, bTmDescpagamento, dttRegistratore, True) Then Return False
			End If


			Return True


		Catch ex As Exception

			If GestErrorCallThrow() Then
				' When the error is not rethrown, the function returns False.
				Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
			Else
				Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
			End If

		Finally

			' Runs on every exit, including the early returns.
			GC.Collect()

		End Try

	End Function

	''' <summary>
	''' Only IMEX_ERROR events are forwarded to the caller. GRIAGG events are ignored.
	''' </summary>
	Public Overridable Sub BeIeImex_GestisciEventiEntity(ByVal sender As Object, ByRef e As NTSEventArgs)
		Try

			If e.TipoEvento = "GRIAGG" Then

			ElseIf e.TipoEvento = "IMEX_ERROR" Then
				Call ThrowRemoteEvent(New NTSEventArgs("", e.Message))
			End If

		Catch ex As Exception

			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
			Else
				Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
			End If

		End Try
	End Sub

	''' <summary>
	''' Controlli preliminari sulla generazione del file per il Sarema.
	''' </summary>
	''' <param name="dttRegistratore"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overridable Function TestPreGeneraFileSarema(ByVal dttRegistratore As DataTable) As Boolean

		Try


			If dttEc.Rows.Count = 0 Then
				Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128693111072187500, "Nessuna riga rilevata per la generazione del file per il registratore di cassa.")))
				Return False
			End If

			'Test resto a zero.
			If Me.dsShared.Tables("REPRATRESI").Rows.Count = 0 Then
				If CLN__STD.NTSCDec(dttEt.Rows(0).Item("et_totdoc")) < 0 Then
					Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128693111898125000, "Attenzione! corrispettivo con totale documento negativo. Stampa non possibile.")))
					Return False
				End If

				If CLN__STD.NTSCDec(dttEt.Rows(0).Item("et_abbuono")) < 0 Then
					Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128693112343906250, "Attenzione! corrispettivo con abbuono negativo. Stampa non possibile.")))
					Return False
				End If
			End If

			Return True


		Catch ex As Exception

			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
			Else
				Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
			End If
		End Try

	End Function


	''' <summary>
	''' 20150510
	''' Generazione del file captive per Sarema
	''' </summary>
	''' <param name="strPath">Path file registratore.</param>
	''' <param name="strFile">Nome file registratore.</param>
	''' <param name="strTmTipork">Tipo documento.</param>
	''' <param name="nTmAnno">Anno</param>
	''' <param name="strTmSerie">Serie</param>
	''' <param name="lTmNumdoc">Numero.</param>
	''' <param name="bEsponiResto">Resto del pagamento sullo scontrino.</param>
	''' <param name="bScontiAValore">Specificare gli sconti a valore.</param>
	''' <param name="bEsponiValoreNetto">Esplicitare il prezzo di riga al netto di iva.</param>
	''' <param name="bEsponiTipoPag">Esplicitare il tipo principale del pagamento.</param>
	''' <param name="dttRegistratore">Informazioni registratore di cassa.</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overridable Function GeneraFileSarema(ByVal strPath As String, ByVal strFile As String, ByVal strTmTipork As String, ByVal nTmAnno As Integer, ByVal strTmSerie As String, ByVal lTmNumdoc As Integer, ByVal bEsponiResto As Boolean, _
			ByVal bScontiAValore As Boolean, ByVal bEsponiValoreNetto As Boolean, ByVal bEsponiTipoPag As Boolean, dttRegistratore As DataTable) As Boolean

		Try
			Return GeneraFileSarema(strPath, strFile, strTmTipork, nTmAnno, strTmSerie, lTmNumdoc, bEsponiResto, bScontiAValore, bEsponiValoreNetto, bEsponiTipoPag, dttRegistratore, False)


		Catch ex As Exception

			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
			Else
				Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
			End If
		End Try

	End Function

	''' <summary>
	''' 20150510
	''' Generazione del file captive per Sarema
	''' </summary>
	''' <param name="strPath">Path file registratore.</param>
	''' <param name="strFile">Nome file registratore.</param>
	''' <param name="strTmTipork">Tipo documento.</param>
	''' <param name="nTmAnno">Anno</param>
	''' <param name="strTmSerie">Serie</param>
	''' <param name="lTmNumdoc">Numero.</param>
	''' <param name="bEsponiResto">Resto del pagamento sullo scontrino.</param>
	''' <param name="bScontiAValore">Specificare gli sconti a valore.</param>
	''' <param name="bEsponiValoreNetto">Esplicitare il prezzo di riga al netto di iva.</param>
	''' <param name="bEsponiTipoPag">Esplicitare il tipo principale del pagamento.</param>
	''' <param name="dttRegistratore">Informazioni registratore di cassa.</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overridable Function GeneraFileSarema(ByVal strPath As String, ByVal strFile As String, ByVal strTmTipork As String, ByVal nTmAnno As Integer, ByVal strTmSerie As String, ByVal lTmNumdoc As Integer, ByVal bEsponiResto As Boolean, _
			ByVal bScontiAValore As Boolean, ByVal bEsponiValoreNetto As Boolean, ByVal bEsponiTipoPag As Boolean, dttRegistratore As DataTable, ByVal bNoFiscale As Boolean) As Boolean

		'Stringa completa path + nome file
		Dim strFileCompleto As String
		'Variabile swith per determinare il tipo di file da creare.
		Dim sw As Integer
		Dim tmLinea As String
		Dim nTmDesArtLen As Integer
		Dim curTmTotDoc As Decimal
		Dim curTmAbbua As Decimal
		Dim strTmSemaforo As String
		' Array contenenti le condizioni di applicazione delle offerte da 
		' stampare sullo scontrino
		Dim strTmPro_Condizioni As String
		' Strutture di servizio
		Dim tmDbtGsteEc As DataTable
		Dim tmStrFLGScC As StreamWriter = Nothing
		Dim dtbScontiOmaggio As New DataTable
		Dim strTmTestoScontoOmaggio As String = ""
		Dim dtbSconti As New DataTable


		Try


			'
			'Valutare se portare le tre funzioni in un'unico file, in modo da facilitare la gestione.
			'Non sarà uno scontrino parlante, per cui lasciarle così...
			'

			'Dimensioni riga in formato stringa
			Dim strTmTotDocLen As String


			Dim oRVRic As Object
			Dim oTmParams As ArrayList

			oRVRic = Nothing
			oTmParams = New ArrayList(New Object() {strPath, strFile, strTmTipork, nTmAnno, strTmSerie, lTmNumdoc, bEsponiResto, bScontiAValore, bEsponiValoreNetto, bEsponiTipoPag, dttRegistratore, bNoFiscale})
			If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), oTmParams, oRVRic) = True Then
				Return CBool(oRVRic)
			End If

			' These are the semaphore file name and the maximum article description length used
			' for every line written.
			strTmSemaforo = CLN__STD.NTSCStr(dttRegistratore.Rows(0).Item("tb_safilesema"))
			nTmDesArtLen = CLN__STD.NTSCInt(dttRegistratore.Rows(0).Item("tb_samaxdesart"))

			If TestPreGeneraFileSarema(dttRegistratore) = False Then Return False


			curTmAbbua = CLN__STD.NTSCDec(dttEt.Rows(0).Item("et_abbuono"))
			curTmTotDoc = CLN__STD.NTSCDec(dttEt.Rows(0).Item("et_totdoc"))

			AddDirSep(strPath)
			strFileCompleto = strPath & strFile


			' Waits up to 201 checks of 25 ms, about 5 seconds, for the semaphore file to
			' disappear. If it is still there after that, the loop ends and the file is written
			' anyway.
			Dim out As Integer
			For out = 0 To 200
				If File.Exists(strPath & strTmSemaforo) = False Then
					Exit For
				End If
				Thread.Sleep(25)
			Next
			If File.Exists(strFileCompleto) = True Then File.Delete(strFileCompleto)
			' The FINESCO file is named as VerificaScontrinoStampato looks for it: the file name
			' upper-cased, with "SR_DATI" replaced.
			If File.Exists(strPath & strFile.ToUpper.Replace("SR_DATI", "FINESCO")) = True Then File.Delete(strPath & strFile.ToUpper.Replace("SR_DATI", "FINESCO"))
			' Append mode starts from an empty file here, because any previous file was deleted
			' just above.
			tmStrFLGScC = New StreamWriter(strFileCompleto, True)
			bRigaAggiuntaSarema = False


			' True when no row has xxo_gift = 'N', that is, every row is a gift card sale. In that
			' case the two selections below do not filter on xxo_gift. dttEc is known to have rows
			' here because TestPreGeneraFileSarema checked it.
			bVenditaGiftCardSarema = dttEc.Select("xxo_gift = 'N'").Length = 0

			'SCONTRINO NON FISCALE.
			If bNoFiscale = True AndAlso CLN__STD.NTSCStr(dttRegistratore.Rows(0).Item("tb_cfgstr2")) = "R" Then

				GeneraFileSarema_StampaScontrinoNonFiscale(nTmDesArtLen, tmStrFLGScC)

				bRigaAggiuntaSarema = True

			Else


				'SCONTRINO FISCALE

				If Me.dsShared.Tables("REPRATRESI").Rows.Count > 0 Then
					tmStrFLGScC.WriteLine("NDCR,:" & oApp.Tr(Me, 130826291869921813, "Reso Merci"))
				Else
					Select Case CLN__STD.NTSCStr(dttEt.Rows(0).Item("et_tipork"))
						Case "N"
							tmStrFLGScC.WriteLine("NDCR,:" & oApp.Tr(Me, 130203566137747944, "Nota Accredito"))

						Case "A", "S"
							Call GeneraFileSarema_InizializzaFattura(tmStrFLGScC)

					End Select
				End If

				' Positive rows with ec_acnum = 0 are written first, in ec_riga order. Negative
				' quantities, rows with ec_acnum above zero and, in a mixed sale, gift rows come
				' after them.
				Dim dtbRighe() As DataRow = dttEc.Select("ec_quant >= 0 AND ec_acnum = 0" & CLN__STD.NTSCStr(IIf(bVenditaGiftCardSarema = True, "", "AND xxo_gift = 'N'")), "ec_riga")
				Dim drwEc As DataRow

				For Each drwEc In dtbRighe

					' A failing row closes the file and returns without writing the trailing lines
					' or the semaphore.
					If GeneraFileSarema_CreaFile(drwEc, bEsponiValoreNetto, bScontiAValore, nTmDesArtLen, dttRegistratore, dtbSconti, tmStrFLGScC) = False Then
						tmStrFLGScC.Close()
						Return False
					End If
				Next

				Dim dtbRigheNeg() As DataRow = dttEc.Select("ec_quant < 0 OR ec_acnum > 0 " & CLN__STD.NTSCStr(IIf(bVenditaGiftCardSarema = True, "", "OR xxo_gift <> 'N'")), "ec_riga")
				'Gestione delle righe negative.
				' 20150728 - Evid: 8033
				For Each drwEc In dtbRigheNeg
					If GeneraFileSarema_CreaFile(drwEc, bEsponiValoreNetto, bScontiAValore, nTmDesArtLen, dttRegistratore, dtbSconti, tmStrFLGScC) = False Then
						tmStrFLGScC.Close()
						Return False
					End If
				Next

				'11.07.16 - Gestione care sconto spec. anagr + articolo.
				'Viene fatto qui perchè deve sempre essere o in cima o in fondo allo scontrino.
				'Sul testo dello sconto va inserito l'importo degli sconti praticati in riga.

				'Promozioni da stampare sullo scontrino
				Call GeneraFileSarema_AggiungiPromozioniDiPiede(tmStrFLGScC, dtbSconti, nTmDesArtLen)

				'10.09.15
				Call GeneraFileSarema_AggiungiSpeseTrasporto(tmStrFLGScC)

				' CLER is written after the rows, promotions and transport costs, and before the
				' discount line.
				Call GeneraFileSarema_ComandoCLER(tmStrFLGScC)

				Call GeneraFileSarema_ScriviAbbuono(tmStrFLGScC, curTmAbbua)


				'Inserire qui l'esposizione della tessera del cliente per avere sconti fidelity commerciale.
				Call GeneraFileSarema_EsponiTessera(dttRegistratore, tmStrFLGScC, nTmDesArtLen)

				'Qui campo C.F./Piva se presente l'anagrafica cliente del documento.
				Call GeneraFileSarema_EsponiCFPIva(dttRegistratore, tmStrFLGScC)

				Call GeneraFileSarema_EsponiPraticaReso(tmStrFLGScC)

				'Quì devono essere inseriti tutti gli altri riferimenti del tipo causale interna.
				Call GeneraFileSarema_AggiungiRiferimentiDoc(tmStrFLGScC, False, 1)

				'Indicare i pagamenti collegati allo scontrino.
				If bEsponiTipoPag Then

					'Indicare il tipo pagamento come specificato sul testo articolo.

					' 20150728 - Evid: 8039
					Call GeneraFileSarema_EsponiPagamento(tmStrFLGScC, dttRegistratore, CLN__STD.NTSCInt(dttEt.Rows(0).Item("et_codpaga2")), CLN__STD.NTSCDec(dttEt.Rows(0).Item("et_pagato2")))
					Call GeneraFileSarema_EsponiPagamento(tmStrFLGScC, dttRegistratore, CLN__STD.NTSCInt(dttEt.Rows(0).Item("et_codpaga")), CLN__STD.NTSCDec(dttEt.Rows(0).Item("et_pagato")))

					' When neither payment amount is positive, a plain CASH line closes the
					' payment section.
					If CLN__STD.NTSCDec(dttEt.Rows(0).Item("et_pagato")) <= 0 AndAlso CLN__STD.NTSCDec(dttEt.Rows(0).Item("et_pagato2")) <= 0 Then
						tmStrFLGScC.WriteLine("CASH;")
					End If

				Else

					'Esposizione resto dello scontrino.
					If (bEsponiResto) Then
						If CLN__STD.NTSCDec(dttEt.Rows(0).Item("et_resto")) > 0 Then
							' The paid amount is sent in hundredths. For example, pagato 20.00
							' plus pagato2 5.50 gives "CASH,V2550;".
							tmStrFLGScC.WriteLine("CASH,V" & CLN__STD.NTSCStr(CLN__STD.ArrDbl((CLN__STD.NTSCDec(dttEt.Rows(0).Item("et_pagato")) + CLN__STD.NTSCDec(dttEt.Rows(0).Item("et_pagato2"))) * 100, 0)) & ";")
						Else
							tmStrFLGScC.WriteLine("CASH;")
						End If
					Else
						tmStrFLGScC.WriteLine("CASH;")
					End If
				End If

				' Only the fiscal receipt: the non-fiscal one has its reference inside its block.
				Call GeneraFileSarema_AggiungiRiferimentiDoc(tmStrFLGScC, False, 2)
			End If


			' Runs for both fiscal and non-fiscal files. CLFS; is written only for types A and S,
			' the same types that get the invoice header.
			Select Case CLN__STD.NTSCStr(dttEt.Rows(0).Item("et_tipork"))
				Case "A", "S"
					tmStrFLGScC.WriteLine("CLFS;")
			End Select

			' Chiusura del file se aperto
			tmStrFLGScC.Flush()
			tmStrFLGScC.Close()

			'LOG
			Call GeneraFileSarema_LogStampaScontrino(strFileCompleto)

			'CREO IL FILE SEMAFORO.

			Return GeneraFileSarema_CreaFileSemaforo(strPath, strTmSemaforo)


		Catch ioex As IOException

			' Nota: la gestione delle errore con throw diverge
			' di conseguenza non è possibile utilizzarla

			Call ThrowRemoteEvent(New NTSEventArgs("", ioex.Message))

		Catch ex As Exception

			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
			Else
				Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
			End If

		Finally
			' Releases the writer on every exit path, including after exceptions.
			If Not tmStrFLGScC Is Nothing Then
				tmStrFLGScC.Close()
				tmStrFLGScC.Dispose()
				tmStrFLGScC = Nothing
			End If

		End Try

	End Function

#End Region

End Class
