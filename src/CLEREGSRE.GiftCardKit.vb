' Handles point-of-sale document lines that carry variable-weight or variable-value barcodes, gift
' cards, vouchers, article measures and kits. ValidaGiftCard and ValidaBuono both load the card's
' movement rows through oCldGsre and then rely on DeterminaResiduoGiftCard, which sums the credit
' left from movements outside the open document. The methods share class state: the line table
' dttEc, the header row dttEt.Rows(0), and the flags bInVenditaGiftCard, bFatturaAcconto and
' bInCalcoloPromo. Every method routes errors through GestErrorCallThrow, which either throws an
' NTSException or raises a remote event; in the second case a function falls through and returns
' its default value, False.
Option Strict Off
Option Explicit On

Imports System.Data.SqlTypes
Imports System.Security.Cryptography


Partial Public Class CLEREGSRE
    Inherits CLERECORE


    ''' <summary>
    ''' Decodes a 13-digit barcode as a weight or a value. Weight patterns are tried first and value
    ''' patterns second, and the article code and decoded amount come back through the ByRef
    ''' arguments. Example: for "2100000012505", Substring(6,6) is "001250", which gives a weight of
    ''' 1250/1000 = 1.25 or a value of 1250/100 = 12.50. Substring(7,5) is "01250", which gives the
    ''' same results.
    ''' </summary>
    Public Overridable Function LeggiBarcodePesoValore(ByVal strCodiceLetto As String, ByRef strBCCodart As String, ByRef nBCTipo As Integer, ByRef dBCPeso As Decimal, ByRef dBCValore As Decimal, ByRef dttOut As DataTable) As Boolean
        Try
            ' The ByRef arguments are packed into a list so that a custom override can change
            ' them, and they are copied back only when that override handles the call.
            Dim oParams As New ArrayList(New Object() {strCodiceLetto, strBCCodart, nBCTipo, dBCPeso, dBCValore, dttOut})
            Dim oRes As Object = Nothing
            If CheckInvokeCustomFunction(Me.CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod(), oParams, oRes) Then
                strBCCodart = oParams(1)
                nBCTipo = oParams(2)
                dBCPeso = oParams(3)
                dBCValore = oParams(4)
                dttOut = oParams(5)
                Return CBool(oRes)
            End If

            If Not bAbilBarcodeVariabili Then Return False

            ' Any code that is not exactly 13 numeric characters is not treated as a variable
            ' barcode, so the Substring calls below cannot run past the end.
            If Len(strCodiceLetto) <> 13 Then Return False
            If Not IsNumeric(strCodiceLetto) Then Return False

            If Not oCldGsre.BarcodePeso(strDittaCorrente, strCodiceLetto, dttOut) Then Return False
            If dttOut.Rows.Count > 0 Then
                ' The six-Q pattern must be tested first because any code containing "QQQQQQ" also
                ' contains "QQQQQ"; reversing the order would decode six-digit weights with the
                ' five-digit slice.
                If NTSCStr(dttOut.Rows(0)("bc_code")).Contains("QQQQQQ") Then
                    nBCTipo = 1
                    strBCCodart = NTSCStr(dttOut.Rows(0)("bc_codart"))
                    dBCPeso = NTSCDec(strCodiceLetto.Substring(6, 6)) / 1000
                ElseIf NTSCStr(dttOut.Rows(0)("bc_code")).Contains("QQQQQ") Then
                    nBCTipo = 1
                    strBCCodart = NTSCStr(dttOut.Rows(0)("bc_codart"))
                    dBCPeso = NTSCDec(strCodiceLetto.Substring(7, 5)) / 1000
                End If
            End If
            ' A weight match returns here, so the value lookup below refills dttOut only when no
            ' weight pattern matched.
            If nBCTipo = 1 Then Return True

            If Not oCldGsre.BarcodeValore(strDittaCorrente, strCodiceLetto, dttOut) Then Return False
            If dttOut.Rows.Count > 0 Then
                ' The same rule applies here: six Vs are tested before five for the same
                ' containment reason, and value digits are divided by 100, not 1000.
                If NTSCStr(dttOut.Rows(0)("bc_code")).Contains("VVVVVV") Then
                    nBCTipo = 2
                    strBCCodart = NTSCStr(dttOut.Rows(0)("bc_codart"))
                    dBCValore = NTSCDec(strCodiceLetto.Substring(6, 6)) / 100
                ElseIf NTSCStr(dttOut.Rows(0)("bc_code")).Contains("VVVVV") Then
                    nBCTipo = 2
                    strBCCodart = NTSCStr(dttOut.Rows(0)("bc_codart"))
                    dBCValore = NTSCDec(strCodiceLetto.Substring(7, 5)) / 100
                End If
            End If
            If nBCTipo = 2 Then Return True

            ' A code that matches neither family returns False; in that case the ByRef outputs are
            ' left as the caller passed them.
            Return False

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Valida la gift card letta
    ''' </summary>
    ''' <remarks>Valida gift Card uscita</remarks>
    Public Overridable Function ValidaGiftCard(ByVal strBarcode As String, ByRef dResiduo As Decimal, ByRef dResiduoIva As Decimal, ByVal bSkipCheckInDocu As Boolean) As Boolean
        ' This method works in two modes. In selling mode (bInVenditaGiftCard) the card must have
        ' no movements yet. Otherwise the card must have movements, and its residual credit is
        ' returned. Passing bSkipCheckInDocu disables the duplicate-line check, the expiry checks
        ' and the "already sold" check.
        Dim dttMovimenti As DataTable = Nothing
        Dim dttPromoBC, dtt As New DataTable
        Dim dttValidaCodArt As New DataTable
        Try

            ' Controlla che la gift card letta non sia già nei righi del documento
            If dttEc.Select("ec_matric = " & CStrSQL(strBarcode)).Length > 0 And Not bSkipCheckInDocu Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129992865693949301, "Questa Gift Card è già stata letta in questo documento")))
                Return False
            End If

            ' Controlla che sia presente a sistema un record con barcode uguale a quello letto
            If Not oCldGsre.ValidaGiftCard(strDittaCorrente, strBarcode, dttMovimenti) Then Return False

            ' Controlla che gift card sia già stata venduta
            If dttMovimenti.Rows.Count = 0 Then
                ' A card with no movements is valid only when it is being sold; redeeming it
                ' fails.
                If bInVenditaGiftCard Then
                    Dim dttRes As New DataTable
                    ' The return value of VerificaBarcode is not used; only whether dttRes has
                    ' rows decides the outcome.
                    oCldGsre.VerificaBarcode(strDittaCorrente, strBarcode, dttRes)
                    If dttRes.Rows.Count = 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129999773395225695, "Il barcode della gift card non è stato trovato.")))
                        Return False
                    End If

                    ' Controlla che il barcode letto corrisponda e non sia scaduto

                    oCldGsre.ValCodiceDb(NTSCStr(dttRes.Rows(0)("bc_codart")), NTSCStr(strDittaCorrente), "ARTICOGIFT", "S", "", dttPromoBC)
                    If dttPromoBC.Rows.Count = 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129999772017209194, "La Gift Card non è stata configurata correttamente." & vbNewLine & "Andare nell'anagrafica articoli e dal menù strumenti selezionare 'Dettaglio Gift Card'")))
                        Return False
                    End If
                    ' The VAT check below applies only when the article is found; if dtt is empty,
                    ' the check is skipped.
                    ValidaCodiceArticolo(NTSCStr(dttRes.Rows(0)("bc_codart")), "", dtt)
                    If dtt.Rows.Count > 0 Then
                        If NTSCInt(dtt.Rows(0)("ar_codiva")) = 0 Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130225814871013525, "Non è possibile vendere la Gift Card finchè non verrà configurato un codice iva nell'anagrafica dell'articolo.")))
                            Return False
                        End If
                    End If
                    ' Expiry uses <= here, so a card whose expiry equals the current moment
                    ' already counts as expired. The redemption check in DeterminaResiduoGiftCard
                    ' uses < instead.
                    If NTSCDate(dttPromoBC.Rows(0)("ag_dtscad")) <= Now() And Not bSkipCheckInDocu Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129999772017209193, "Non è possibile vendere la Gift Card perchè risulta scaduta il |" & NTSCDate(dttPromoBC.Rows(0)("ag_dtscad")) & "|")))
                        Return False
                    End If
                    Return True
                Else
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129992816012819207, "La Gift Card non risulta venduta")))
                    Return False
                End If

            End If

            ' When selling, existing movements mean the card was already sold; the message shows
            ' the date of the first movement row.
            If bInVenditaGiftCard And Not bSkipCheckInDocu Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129992816448293655, "La Gift Card risulta essere già stata venduta il |" & NTSCDate(dttMovimenti.Rows(0)("mg_dtmov")).ToShortDateString & "|")))
                Return False
            End If


            ' Only the redeem path reaches this line, and dttMovimenti has at least one row here,
            ' as DeterminaResiduoGiftCard requires.
            Return DeterminaResiduoGiftCard(dttMovimenti, bSkipCheckInDocu, dResiduo, dResiduoIva)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try

    End Function


    ''' <summary>
    ''' Valida l'inserimento del buono
    ''' </summary>
    Public Overridable Function ValidaBuono(ByVal dtrEc As DataRow, ByVal strArt As String, ByRef dttArtOut As DataTable) As Boolean
        ' Validates a voucher and, on success, stamps its residual credit, its VAT code and the
        ' "B" gift marker onto the line row dtrEc. It also loads article "D" into dttArtOut.
        Dim dttMovimenti As DataTable = Nothing
		Dim dResiduo, dResidivo As Decimal

        Try

			' Controlla che sia presente a sistema un record con barcode uguale a quello letto
            If Not oCldGsre.VerificaBuono(strDittaCorrente, strArt, dttMovimenti) Then Return False


			' Controllo che il buono sia ancora attivo
			If dttMovimenti.Rows.Count = 0 Then
				' A voucher with no movements is rejected without raising any message.
				Return False
			End If

			' Controllo di non rincaricare lo stesso buono
			If dttEc.Select("ec_matric = " & CStrSQL(strArt)).Length > 0 AndAlso Not dttArtOut Is Nothing Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130827336493145874, "Questa buono è già nel documento")))
                Return False
            End If

            ' bSkipCheckInDocu is always False here, so the expiry check and the exhausted-credit
            ' check both apply to vouchers.
            If Not DeterminaResiduoGiftCard(dttMovimenti, False, dResiduo, dResidivo) Then Return False


            dtrEc("xxo_gift") = "B"
            dtrEc("xxo_giftres") = dResiduo
            dtrEc("xxo_giftresiva") = dResidivo
            dtrEc("xxo_giftasaldo") = strBuoniASaldo
			dtrEc("ec_matric") = strArt

            Dim drBuono As DataRow = dttMovimenti.Rows(0)
            ' The VAT code comes from the document of the first movement row; a result of 0 leaves
            ' the line's existing ec_codiva untouched.
            Dim nCodIva As Integer = oCldGsre.DeterminaIVABuono(strDittaCorrente, NTSCStr(drBuono("mg_tipork")), NTSCInt(drBuono("mg_anno")), NTSCStr(drBuono("mg_serie")), NTSCInt(drBuono("mg_numdoc")))

            If nCodIva <> 0 Then dtrEc("ec_codiva") = nCodIva
            drBuono = Nothing

            ValidaCodiceArticolo("D", "", dttArtOut)

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
            ' Returning Nothing from a Boolean function yields False.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Determina il residuo delle giftCard
    ''' </summary>
    Public Overridable Function DeterminaResiduoGiftCard(ByVal dttMovimenti As DataTable, ByVal bSkipCheckInDocu As Boolean, ByRef dResiduo As Decimal, ByRef dResiduoIva As Decimal) As Boolean
        ' Requires at least one row in dttMovimenti and a loaded dttEt, because row 0 of each is
        ' read without any check.
        Try
            ' Controllo che gift card non sia finita
            If bFatturaAcconto Then
                ' Gift cards and vouchers are refused in deposit invoices before any total is
                ' computed.
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130029764054305217, "Non è possibile usare Gift Card\Buoni nei documenti di acconto.")))
                Return False
            End If


            If NTSCDate(dttMovimenti.Rows(0)("mg_dtscad")) < Now() And Not bSkipCheckInDocu Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129992817915598879, "Credito scaduto il |" & NTSCDate(dttMovimenti.Rows(0)("mg_dtscad")).ToShortDateString & "|")))
                Return False
            End If

            dResiduo = 0
            dResiduoIva = 0

            ' Rows whose type, year, series and number match the open document (dttEt row 0) are
            ' skipped, so the document's own lines do not reduce the credit being checked.
            ' Example: rows of 50 and -20 from other documents plus -10 from this document give a
            ' residual of 30.
            For I As Integer = 0 To dttMovimenti.Rows.Count - 1
                With dttMovimenti.Rows(I)

                    If NTSCStr(.Item("mg_tipork")) <> NTSCStr(dttEt.Rows(0)("et_tipork")) OrElse NTSCInt(.Item("mg_anno")) <> NTSCInt(dttEt.Rows(0)("et_anno")) OrElse NTSCStr(.Item("mg_serie")) <> NTSCStr(dttEt.Rows(0)("et_serie")) OrElse NTSCInt(.Item("mg_numdoc")) <> NTSCInt(dttEt.Rows(0)("et_numcom")) Then
                        dResiduo = dResiduo + NTSCDec(dttMovimenti.Rows(I)("mg_valore"))
                        dResiduoIva = dResiduoIva + NTSCDec(dttMovimenti.Rows(I)("mg_valoreivato"))
                    End If

                End With

            Next

            ' Controllo che il buono non abbia solo aliquota a zero
            If dResiduo > 0 And dResiduoIva = 0 Then
                Dim dttIva As New DataTable
                ValidaCodiceArticolo(NTSCStr(dttMovimenti.Rows(0)("mg_codart")), "", dttIva)
                If dttIva.Rows.Count > 0 Then
                    dResiduoIva = AggiungiIva(dResiduo, NTSCInt(dttIva.Rows(0)("ar_codiva")))
                End If
            End If


            ' A residual of zero or less fails unless checks are skipped; in that case the caller
            ' receives the non-positive total.
            If dResiduo <= 0 And Not bSkipCheckInDocu Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129992821410640575, "Credito residuo esaurito")))
                Return False
            End If

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try

    End Function


    ''' <summary>
    ''' Returns, through dtrRow, the document lines marked as gift card or voucher (xxo_gift other
    ''' than 'N') whose price is zero. In selling mode it returns False without assigning dtrRow.
    ''' </summary>
    Public Overridable Function CheckGiftCard0(ByRef dtrRow As DataRow()) As Boolean
        Try

			If bInVenditaGiftCard Then Return False

            dtrRow = dttEc.Select("xxo_gift <> 'N' AND ec_prezzo = 0")

            Return dtrRow.Length > 0

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Each of the three measures is handled with its own setting; the settings are independent, so
    ''' any subset of them may be filled.
    ''' </summary>
    Public Overridable Sub RiportaMisuraDaArtico(ByVal dtrEc As DataRow, ByVal bDaUnMis As Boolean)
        Try
			RiportaMisuraDaArtico_ImpostaMisura(dtrEc, lRiportaMisura1DaArtico, 1, bDaUnMis)
			RiportaMisuraDaArtico_ImpostaMisura(dtrEc, lRiportaMisura2DaArtico, 2, bDaUnMis)
			RiportaMisuraDaArtico_ImpostaMisura(dtrEc, lRiportaMisura3DaArtico, 3, bDaUnMis)

		Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Sub

	''' <summary>
	''' A setting of 0 does nothing, and a measure that already has a non-zero value is never
	''' overwritten. Otherwise the value is copied from the article, under the rule that the setting
	''' selects. This code assumes the article exists, because dtt.Rows(0) is read directly.
	''' </summary>
	Public Overridable Sub RiportaMisuraDaArtico_ImpostaMisura(ByVal dtrEc As DataRow, ByVal lRiportaMisuraDaArtico As Integer, ByVal lNumMisura As Integer, ByVal bDaUnMis As Boolean)
		Dim dtt As DataTable = Nothing
		Try

			' Se non è previsto di riportare la misura
			If lRiportaMisuraDaArtico = 0 Then Exit Sub

			' Se la misura letta ha un valore
			If NTSCDec(dtrEc("ec_misura" & lNumMisura)) <> 0 Then Exit Sub

			' Reperisco i dati dall'articolo
			ValidaCodiceArticolo(NTSCStr(dtrEc("ec_codart")), "", dtt)

			' With setting 1, the measure is copied only when the line unit equals ar_um4. With
			' setting -1, it is copied unless the call came from a unit-of-measure change
			' (bDaUnMis). Any other value leaves the line unchanged.
			Select Case lRiportaMisuraDaArtico
				Case 1	'Se l'unità di misura dell'articolo corrisponde a quella nel rigo e se c'è un valore nella misura nell'articolo
					If NTSCStr(dtrEc("ec_unmis")) = NTSCStr(dtt.Rows(0)("ar_um4")) Then
						dtrEc("ec_misura" & lNumMisura) = dtt.Rows(0)("ar_misura" & lNumMisura)
					End If

				Case -1
                    ' Caso in cui in un documento di vendita venga letto un prodotto (perché ad esempio legato ad una promo/omaggio) e quel prodotto sia di tipo decimale.
                    ' Se ho il prodotto con contenuto (fisso) 2,5 metri e lo vendo per 20 mt.
                    If Not bDaUnMis Then dtrEc("ec_misura" & lNumMisura) = dtt.Rows(0)("ar_misura" & lNumMisura)
            End Select

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
	End Sub

	''' <summary>
	''' Expands a kit line into its component lines. The xxo_bnew flag marks whether that has
	''' already happened: "N" means the line is processed, and it is never expanded again.
	''' </summary>
	Public Overridable Function ScriviRigheKit(ByRef dtrEC As DataRow) As Boolean
		Dim dttKit As New DataTable
		Dim nIndiceKit As Integer
		Try
			' When orders are being imported, the kit line is marked as processed without writing
			' any components.
			If bInImportaOrdini Then
				dtrEC("xxo_bnew") = "N"
				Return True
			ElseIf (NTSCStr(dtrEC("xxo_bnew")) = "N") Then
				Return True
			Else

				' A failed component lookup returns False; the Finally block below still
				' recalculates promotions.
				If Not oCldGsre.GetArticoFigliKit(strDittaCorrente, dtrEC("ec_codart").ToString, dttKit) Then Return False
				If dttKit.Rows.Count = 0 Then
					' A kit with no components is reported but still returns True. xxo_bnew is not
					' set to "N", so a later call will try the expansion again.
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128552539613529952, "Per l'articolo kit '|" & dtrEC("ec_codart").ToString & "|' non sono stati trovati articoli componenti.")))
					Return True
				End If

				' Scrivo ogni riga associata al kit.
				bInCalcoloPromo = True
				For nIndiceKit = 0 To dttKit.Rows.Count - 1
					ScriviRigaKit(dttKit.Rows(nIndiceKit), dtrEC)
				Next
				' Segno la riga del kit come non new dal momento che è stata processata.
				dtrEC("xxo_bnew") = "N"
				dttKit.Clear()
				Return True
			End If


		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
			End If
		Finally
			bInCalcoloPromo = False
			CalcolaPromozioni()
		End Try
	End Function

End Class
