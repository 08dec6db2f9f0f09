' When the article code column of a document line changes, this fills the rest of that line from
' tables already loaded on the class: the article row (dttArti), the document header (dttEt) and
' three barcode sources (dttBarcode, dttUdC, dttBcPesoVal), reading only row 0 of each. Barcode
' data sets unit, packages, quantity and price. Quantities are then converted, and descriptions,
' commercial conditions, location and lot are set through the helpers oCleComm and oCldGsre. The
' code expects those tables to be filled before the column event fires. It returns True once every
' step has run, and False on an early exit or an error.
Option Strict Off
Option Explicit On


Imports Microsoft.VisualBasic.DateAndTime
Imports System.Math
Imports System.Xml.Schema
Imports System.Xml.XPath
Imports System.Xml.Xsl

Imports SytaVan.CLN__STD
Imports SytaVan.CLN_DBSTD
Imports SytaVan.CLN_STRUTT
Imports SytaVan.CLD__BASE
Imports SytaVan.CLE__BASE

Partial Public Class CLEREGSRE
	Inherits CLERECORE


	''' <summary>
	''' e.ProposedValue serves as the article code for the third-unit conversion, the promotion
	''' lookup and the location proposal, while e.Row("ec_codart") is read everywhere else.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_codart_STD(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Dim bCancel As Boolean
		Dim dtt_tabellone_aggiornato As DataTable
		Dim nImpUMP As Decimal
		Dim strCodartComm As String = ""
		Dim strDescrLing As String = ""
		Dim strDesintLing As String = ""
		Dim strNoteLing As String = ""
		Dim nImpLordo As Decimal
		Dim ubicazione As String
		Dim nConto As Integer
   
		' Created before the Try so the Finally block can always clear it, even when an exception
		' occurs before the lot lookup.
		dtt_tabellone_aggiornato = New DataTable

		nImpLordo = 0

		strDescrLing = ""
		strDesintLing = ""
		strNoteLing = ""

		Try
			'Controllo se il codice articolo letto é valorizzato
			If NTSCStr(e.Row("ec_codart")).Trim = "" Then
				' The GoTo leaves the Try, so the Finally still runs and the method returns False
				' without touching the row.
				bCancel = False
				GoTo uscita
			End If

			'Controllo se letto dati dell'articolo
			If dttArti.Rows.Count = 0 Then
				bCancel = False
				GoTo uscita
			End If

			'Valorizzazione con determinati valori del dttarti e dttet
			If NTSCStr(e.Row("xxo_gift")) = "B" AndAlso NTSCStr(e.Row("ec_codart")) = "D" Then
                '*** Fix buono con codice articolo D e testa espositore

            Else
                e.Row("xxo_gift") = dttArti.Rows(0)("ar_flgift")
            End If
			e.Row("ec_ump") = dttArti.Rows(0)("ar_unmis")
            e.Row("ec_flkit") = dttArti.Rows(0)("ar_tipokit")
            If NTSCStr(dttArti.Rows(0)("ar_tipokit")).Trim = "" Then e.Row("ec_ktriga") = 0

			' A nonzero header et_codese overrides the article VAT code on every line; otherwise
			' the article code is used, except that "B" lines keep their current code.
			If NTSCInt(dttEt.Rows(0)("et_codese")) = 0 Then
				If NTSCStr(e.Row("xxo_gift")) <> "B" Then e.Row("ec_codiva") = dttArti.Rows(0)("ar_codiva")
			Else
				e.Row("ec_codiva") = dttEt.Rows(0)("et_codese")
			End If

			' The three barcode sources are tried in order (dttBarcode, then dttUdC, then
			' dttBcPesoVal), and only the first one with a row is used; with none, the unit comes
			' from the article.
			If dttBarcode.Rows.Count > 0 Then
				Dim dbCodArtRow As DataRow = dttBarcode.Rows(0)
				e.Row("ec_matric") = dbCodArtRow("bc_code")
				e.Row("ec_unmis") = dbCodArtRow("bc_unmis")
                ' With bBarcodeDerogaQta the barcode quantity goes straight into ec_quant with one
                ' package; with bBarcodeConQta it becomes the package count, which is converted to
                ' ec_quant further down.
                If bBarcodeDerogaQta Then
                    e.Row("ec_colli") = 1
                    e.Row("ec_quant") = dbCodArtRow("bc_quant")
                ElseIf bBarcodeConQta Then
                    e.Row("ec_colli") = dbCodArtRow("bc_quant")
                Else
                    e.Row("ec_colli") = 1
                End If
                e.Row("ec_tctaglia") = dbCodArtRow("bc_tagl")
                e.Row("ec_fase") = dbCodArtRow("bc_fase")
                dbCodArtRow = Nothing
            Else
                If dttUdC.Rows.Count > 0 Then
                    Dim dbCodArtRow As DataRow = dttUdC.Rows(0)
                    e.Row("ec_matric") = dbCodArtRow("mp_barcode")
                    e.Row("ec_unmis") = dbCodArtRow("mp_unmis")
                    e.Row("ec_colli") = dbCodArtRow("mp_colli")
                    e.Row("ec_quant") = dbCodArtRow("mp_quant")
                    e.Row("ec_fase") = dbCodArtRow("mp_fase")
                    e.Row("ec_lotto") = dbCodArtRow("mp_lotto")
                    e.Row("ec_nmatric") = dbCodArtRow("mp_matric")
                    e.Row("ec_commeca") = dbCodArtRow("mp_commeca")
                    e.Row("ec_tctaglia") = dbCodArtRow("mp_tctaglia")
                    e.Row("ec_tcindtagl") = dbCodArtRow("mp_tcindtagl")
                    dbCodArtRow = Nothing
                Else
                    If dttBcPesoVal.Rows.Count > 0 Then
                        Dim dbCodArtRow As DataRow = dttBcPesoVal.Rows(0)
                        e.Row("ec_matric") = dbCodArtRow("bc_code")
                        e.Row("ec_unmis") = dbCodArtRow("bc_unmis")
                        ' A zero weight leaves ec_colli as it was, so the proposed or converted
                        ' quantity still applies.
                        If NTSCDec(dbCodArtRow("peso")) <> 0 Then e.Row("ec_colli") = dbCodArtRow("peso")
                        'Valorizzazione prezzo
                        If NTSCDec(dbCodArtRow("valore")) <> 0 Then
                            ' The price column depends on header et_scorpo: "N" fills the net
                            ' ec_prezzo, anything else fills ec_preziva. A VAT-inclusive barcode
                            ' value is therefore unscorporated for "N", and a net value gets VAT
                            ' added otherwise, using the ec_codiva set above.
                            If bBarcodeValoreIvati Then
                                If NTSCStr(dttEt.Rows(0)("et_scorpo")) = "N" Then
                                    e.Row("ec_prezzo") = ScorporaIva(NTSCDec(dbCodArtRow("valore")), NTSCInt(e.Row("ec_codiva")), 0)
                                Else
                                    e.Row("ec_preziva") = dbCodArtRow("valore")
                                End If
                            Else
                                If NTSCStr(dttEt.Rows(0)("et_scorpo")) = "N" Then
                                    e.Row("ec_prezzo") = dbCodArtRow("valore")
                                Else
                                    e.Row("ec_preziva") = AggiungiIva(NTSCDec(dbCodArtRow("valore")), NTSCInt(e.Row("ec_codiva")))
                                End If
                            End If
                        End If
                        e.Row("ec_tctaglia") = dbCodArtRow("bc_tagl")
                        e.Row("ec_fase") = dbCodArtRow("bc_fase")
                        dbCodArtRow = Nothing
                    Else
                        ' Only lines whose gift flag is "N" get their matric blanked to a space.
                        If NTSCStr(e.Row("xxo_gift")) = "N" Then
                            e.Row("ec_matric") = " "
                        End If
                        If e.Row("ec_codart").ToString <> "D" And e.Row("ec_codart").ToString <> "M" Then
                            ' ar_umdapr picks the proposed unit: P primary, S second, C
                            ' ar_confez2, Q ar_um4. For example, "S" with an empty ar_unmis2
                            ' leaves ec_unmis untouched, and if that is empty the check below
                            ' falls back to ar_unmis.
                            Select Case dttArti.Rows(0)("ar_umdapr").ToString
                                Case "P"
                                    e.Row("ec_unmis") = dttArti.Rows(0)("ar_unmis").ToString
                                Case "S"
                                    If dttArti.Rows(0)("ar_unmis2").ToString.Trim <> "" Then
                                        e.Row("ec_unmis") = dttArti.Rows(0)("ar_unmis2").ToString
                                    End If
                                Case "C"
                                    If dttArti.Rows(0)("ar_confez2").ToString.Trim <> "" Then
                                        e.Row("ec_unmis") = dttArti.Rows(0)("ar_confez2").ToString
                                    End If
                                Case "Q"
                                    If dttArti.Rows(0)("ar_um4").ToString.Trim <> "" Then
                                        e.Row("ec_unmis") = dttArti.Rows(0)("ar_um4").ToString
                                    End If
                                Case Else
                                    e.Row("ec_unmis") = dttArti.Rows(0)("ar_unmis").ToString
                            End Select
                        Else
                            e.Row("ec_unmis") = dttArti.Rows(0)("ar_unmis")
                        End If
                        If NTSCStr(e.Row("ec_unmis")) = "" Then
                            e.Row("ec_unmis") = dttArti.Rows(0)("ar_unmis")
                        End If
                    End If
                End If
            End If


			' With no quantity yet, dQtaProposta goes to ec_quant for primary-unit articles,
			' otherwise to ec_colli, so the conversion below derives the quantity from it.
			If NTSCDec(e.Row("ec_quant")) = 0 Then
                If NTSCStr(dttArti.Rows(0)("ar_umdapr")) = "P" Then
                    e.Row("ec_quant") = dQtaProposta
                Else
                    e.Row("ec_colli") = dQtaProposta
                End If
            End If
            e.Row("xxo_art62") = dttArti.Rows(0)(strColonnaArt62)

			' Records whether this article and unit are priced by unit of measure, as "S" or "N".
			If oCleComm.GestioneUMPrezzo(bGestionePrezzi, "BSVEBOLL", "A", False, e.Row("ec_codart").ToString, e.Row("ec_unmis").ToString, strDittaCorrente) Then
				e.Row("ec_umprz") = "S"
			Else
				e.Row("ec_umprz") = "N"
			End If

			'*** Modifica 29/10/2012
			'Aggiungo il controllo della derogabilita' dei colli al save
			'perche' il campo e' utilizzato sia come qta' che come colli
			'Vado a convertire in modo corretto le qta.
			If (Not bModTCO Or NTSCInt(dttArti.Rows(0)("ar_codtagl")) = 0) And NTSCDec(e.Row("ec_colli")) <> 0 And Not (dttBarcode.Rows.Count > 0 And bBarcodeDerogaQta) Then
				If oCleComm.ConvQuantUMP(strDittaCorrente, e.Row("ec_codart").ToString, e.Row("ec_unmis").ToString, NTSCDec(e.Row("ec_colli")), NTSCDec(e.Row("ec_misura1")), NTSCDec(e.Row("ec_misura2")), NTSCDec(e.Row("ec_misura3")), nImpUMP, False, strCodartComm, oApp.NDecQta, ".", ".", -1, ".", -1, ".", ".") Then
					e.Row("ec_quant") = nImpUMP
				Else
					e.Row("ec_quant") = 0
				End If
				If strCodartComm <> "" Then
					ThrowRemoteEvent(New NTSEventArgs("", strCodartComm))
				End If
			End If

			' Values decoded from the scanned barcode are applied after the conversion, so they
			' override anything computed above.
			If strUnMisDaBarcode <> "" Then e.Row("ec_unmis") = strUnMisDaBarcode
			If dColliDaBarcode > 0 Then e.Row("ec_colli") = dColliDaBarcode
			If dQuantDaBarcode > 0 Then e.Row("ec_quant") = dQuantDaBarcode

			' Phase is zero when the article does not manage phases or the LEX module is off.
			' Otherwise it is the barcode phase if positive, else ar_ultfase.
			If dttArti.Rows(0)("ar_gesfasi").ToString = "N" OrElse Not bModLEX Then
				e.Row("ec_fase") = 0
			Else
				If NTSCInt(e.Row("ec_fase")) = NTSCInt(dttArti.Rows(0)("ar_ultfase")) Then e.Row("ec_fase") = 0
				If nFaseArticoloDaBarcode > 0 Then
					e.Row("ec_fase") = nFaseArticoloDaBarcode
				Else
					e.Row("ec_fase") = dttArti.Rows(0)("ar_ultfase")
				End If
			End If
			e.Row("ec_perqta") = dttArti.Rows(0)("ar_perqta")

			' A zero ar_perqta would leave the line without a multiplier, so it defaults to 1.
			If NTSCDec(dttArti.Rows(0)("ar_perqta")) = 0 Then e.Row("ec_perqta") = 1
			If dttArti.Rows(0)("ar_famprod").ToString <> "" Then e.Row("ec_codcfam") = dttArti.Rows(0)("ar_famprod")
			If NTSCInt(dttArti.Rows(0)("ar_numecr")) <> 0 Then e.Row("ec_codcena") = dttArti.Rows(0)("ar_numecr")

			'*** Fix buono ***
			e.Row("xxo_tipoopz") = dttArti.Rows(0)("ar_tipoopz")
			e.Row("xxo_geslotti") = dttArti.Rows(0)("ar_geslotti")
			e.Row("xxo_gesubic") = dttArti.Rows(0)("ar_gesubic")
			e.Row("xxo_gescomm") = dttArti.Rows(0)("ar_gescomm")
			e.Row("xxo_gestmatr") = dttArti.Rows(0)("ar_gestmatr")
			e.Row("xxo_gesfasi") = dttArti.Rows(0)("ar_gesfasi")


            'Descrizione
            '*** Fix buono ***
			If NTSCStr(e.Row("xxo_gift")) = "B" Then
				' Voucher lines get a translated fixed description instead of the article's.
				e.Row("ec_descr") = oApp.Tr(Me, 130827266572128387, "Buono")
			Else
				e.Row("ec_descr") = dttArti.Rows(0)("ar_descr")
			End If
			e.Row("ec_desint") = dttArti.Rows(0)("ar_desint")
			e.Row("ec_note") = dttArti.Rows(0)("ar_note")

			' With a language set, the description, internal description and notes are replaced
			' only when language texts are found.
			If nTabling > 0 Then   'tabling
				If oCleComm.TrovaCodartDescrLingua(strDittaCorrente, e.Row("ec_codart").ToString, nTabling, strDescrLing, strDesintLing, strNoteLing) Then
					e.Row("ec_descr") = strDescrLing
					e.Row("ec_desint") = strDesintLing
					e.Row("ec_note") = strNoteLing
				End If
			End If

            ' Applied after the translation, so ar_pesoca "1" clears the notes in every case.
            If dttArti.Rows(0)("ar_pesoca").ToString = "1" Then e.Row("ec_note") = ""

			e.Row("ec_codnomc") = dttArti.Rows(0)("ar_codnomc")
			e.Row("ec_proorig") = dttArti.Rows(0)("ar_prorig")
			e.Row("ec_percvst") = dttArti.Rows(0)("ar_percvst")

			' Quantity times net weight; for example, 4 × 0.25 gives 1.
			e.Row("ec_massakg") = NTSCDec(e.Row("ec_quant")) * NTSCDec(dttArti.Rows(0)("ar_pesonet"))

			'Tengo conto di un'eventuale unita' di mש necessaria 3°U.M
			'--------------------------------------------------------------------------
            If e.ProposedValue.ToString <> "D" And e.ProposedValue.ToString <> "M" Then
                ' Quantity in the third unit, obtained through the intra conversion; codes "D" and
                ' "M" simply reuse the quantity.
                oCleComm.ConvQuantUMIntra2(strDittaCorrente, e.ProposedValue.ToString, e.Row("ec_ump").ToString, NTSCDec(e.Row("ec_quant")), NTSCDec(e.Row("ec_misura1")), NTSCDec(e.Row("ec_misura2")), NTSCDec(e.Row("ec_misura3")), nImpLordo, 3)
                e.Row("ec_massaum2") = nImpLordo
            Else
                e.Row("ec_massaum2") = NTSCDec(e.Row("ec_quant"))
            End If

			Dim bArtFifo As Boolean = False

			' bArtFifo is True only for articles without phases when no weight/value barcode
			' supplied a nonzero value.
			If dttArti.Rows(0)("ar_gesfasi").ToString = "N" AndAlso (dttBcPesoVal.Rows.Count = 0 OrElse NTSCDec(dttBcPesoVal.Rows(0)("valore")) = 0) Then bArtFifo = True

			' Promotions are checked only for new lines, when enabled and not while importing
			' order lines. The header's et_datcom is the reference date, and a "LEGGPROMO:" remote
			' event returns the promotion code.
			If NTSCStr(e.Row("xxo_bnew")) = "S" Then
				If bAbilitaPromozioni And Not bInImportRigheOrd Then
					'Qua dopo verifico se ci sono promozioni con questo codice promozionale
					If oCldGsre.VerificaPresenzaPromozioni(strDittaCorrente, NTSCStr(e.ProposedValue), NTSCDate(dttEt.Rows(0)("et_datcom")).ToShortDateString) Then
						Dim AEM As New NTSEventArgs("LEGGPROMO:" & NTSCStr(e.ProposedValue), "")
						Me.ThrowRemoteEvent(AEM)
						e.Row("ec_codtpro") = NTSCInt(AEM.RetValue)
					End If
				End If
			End If
			' The third argument is True only when no promotion code was set.
			SettaCondCommerciali(bArtFifo, True, NTSCInt(e.Row("ec_codtpro")) = 0, e.Row, NTSCInt(dttArti.Rows(0)("ar_clascon")), nClscan, 0, True)

			SettaValoriRiga(e.Row)

			'*** Modifica 20/11/2012
			'Associo e imposto i dati inerenti le taglie a video
			If bModTCO Then
				e.Row("xxo_codtagl") = dttArti.Rows(0)("ar_codtagl")
				e.Row("ec_tcindtagl") = dttArti.Rows(0)("ar_codtagl")
			End If

			e.Row("xxo_gruppo") = dttArti.Rows(0)("ar_gruppo")
			e.Row("xxo_sotgru") = dttArti.Rows(0)("ar_sotgru")

			' The counterpart comes from the article only when the header has none, and only when
			' article plus agent counterpart is positive.
			If NTSCInt(dttEt.Rows(0)("et_controp")) = 0 Then
				If NTSCInt(dttArti.Rows(0)("ar_controp")) + lAgControp > 0 Then
					e.Row("ec_controp") = NTSCInt(dttArti.Rows(0)("ar_controp")) + lAgControp
				End If
			End If

			'*** Ubicazione
			If Not bModRME Then
				'se art sfuso nn proponiamo ubic
				If dttArti.Rows(0)("ar_gesubic").ToString = "S" Then
					ubicazione = oCleComm.TrovaUbicazionePerMagazzino(strDittaCorrente, e.Row("ec_codart").ToString, NTSCInt(e.Row("ec_magaz")))
					If ubicazione = "" Then ubicazione = dttArti.Rows(0)("ar_ubicaz").ToString
					If ubicazione <> "" Then
						e.Row("ec_ubicaz") = ubicazione
					Else
						e.Row("ec_ubicaz") = " "
					End If
				End If
			Else
				ubicazione = ""
				PropostaUbicazione("BNREGSRE", NTSCStr(dttEt.Rows(0)("et_tipork")), ".", NTSCStr(e.ProposedValue), NTSCInt(e.Row("ec_fase")), NTSCInt(e.Row("ec_magaz")), " ", ubicazione)
				e.Row("ec_ubicaz") = ubicazione
			End If

			'*** FINE ***
            RiportaMisuraDaArtico(e.Row, False)
			' This checks the management flags of the line being filled.
			If strEAN128Matric <> "" AndAlso NTSCStr(e.Row("xxo_gestmatr")) = "S" Then
				e.Row("ec_nmatric") = strEAN128Matric
			End If

			If strEAN128Lotto <> "" AndAlso NTSCStr(e.Row("xxo_geslotti")) = "S" Then
				'*** Leggiamo la tabella lottox per valorizzare il campo di ec_lotto
				'*** Richiesto nella guida per l'utilizzo del barcode
				CType(oCldGsre, CLD__BASE).ValCodiceDb(strEAN128Lotto, strDittaCorrente, "ANALOTTIX", "S", "", dtt_tabellone_aggiornato, NTSCStr(e.Row("ec_codart")), "", "")
				If dtt_tabellone_aggiornato.Rows.Count = 0 Then
					'*** Valore non esistente lo creo
					dtt_tabellone_aggiornato.Clear()
					Dim strStato As String = ""
					Dim strMsg As String = ""

					' For a missing lot, the customer's an_stato is read from the header account
					' and passed to CreaAnalottiDaLottox together with the EAN128 production and
					' expiry dates; on failure xxo_lottox is emptied.
					nConto = NTSCInt(dttEt.Rows(0)("et_conto"))
					'*** Verifichiamo l'esistenza del cliente
					'*** Riporto anagra per controllare lo stato dell'anagrafica
					CType(oCldGsre, CLD__BASE).ValCodiceDb(nConto.ToString, strDittaCorrente, "ANAGRA", "N", "", dtt_tabellone_aggiornato, "", "", "")
					If dtt_tabellone_aggiornato.Rows.Count > 0 Then
						strStato = NTSCStr(dtt_tabellone_aggiornato.Rows(0)("an_stato")).Trim
					End If
					dtt_tabellone_aggiornato.Clear()
					If Not oCleComm.CreaAnalottiDaLottox(strDittaCorrente, NTSCStr(e.Row("ec_codart")), NTSCDate(dttEt.Rows(0)("et_datdoc")).ToShortDateString, strEAN128Lotto, strStato, 0, strMsg, strEAN128DtProd, strEAN128DtScad) Then
						e.Row("xxo_lottox") = ""
					Else
						If strMsg <> "" Then ThrowRemoteEvent(New NTSEventArgs("", strMsg))
						e.Row("xxo_lottox") = strEAN128Lotto
					End If
				Else
					e.Row("xxo_lottox") = strEAN128Lotto
				End If
			End If

            ' Reached only when every step above ran without an exception.
            bCancel = True
        Catch my_exc As Exception
            ' GestErrorCallThrow decides between rethrowing as NTSException and raising a remote
            ' message; in both cases bCancel stays False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(my_exc, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(my_exc, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            dtt_tabellone_aggiornato.Clear()
        End Try

uscita:
        Return bCancel

    End Function

End Class
