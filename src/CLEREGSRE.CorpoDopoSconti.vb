' These handlers run after a column of a document body row changes. They keep the row's derived
' values in step: the VAT-inclusive price, document totals, discounts, commissions, sub-job, size
' and commercial conditions. They notify the client through ThrowRemoteEvent messages such as
' AGGICAMPI and LEGGIDISP. They share the class flags bInValidazArtico, bInCalcoloPromo and
' bConsentiScontiSuOmaggi, which suppress or allow recalculation, and they read row 0 of dttEt and
' dttArti, so those tables must already hold a row. Every handler routes exceptions through the
' same GestErrorCallThrow branch.
Imports System.Math

Imports SytaVan.CLN__STD
Imports SytaVan.CLNSERV

Partial Public Class CLEREGSRE
	Inherits CLERECORE

	''' <summary>
	''' When the header's et_scorpo is "S", ec_preziva is rebuilt from ec_prezzo with the new VAT
	''' code through AggiungiIva. Totals and row values are recomputed only when neither
	''' bInValidazArtico nor bInCalcoloPromo is set.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_codiva(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Try
			If dttEt.Rows(0).Item("et_scorpo").ToString = "S" Then
                e.Row("ec_preziva") = AggiungiIva(NTSCDec(e.Row("ec_prezzo")), NTSCInt(e.Row("ec_codiva")))
            End If
			If Not bInValidazArtico And Not bInCalcoloPromo Then
				CalcolaTotali()
				SettaValoriRiga(e.Row)
			End If
			Return True
		Catch ex As Exception
			' If GestErrorCallThrow is true, the error is wrapped in an NTSException and rethrown.
			' Otherwise it is sent as a remote event with an empty name, and the function ends
			' without a Return, so it yields False.
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
			End If
		End Try
	End Function
	''' <summary>
	''' For ec_stasino "O", "M" or "P", both commissions are always zeroed, and the eight discount
	''' fields are zeroed too unless bConsentiScontiSuOmaggi is set. Any other value leaves
	''' discounts and commissions untouched.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_stasino(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Try
			Select Case e.Row("ec_stasino").ToString
				Case "O", "M", "P"
					If Not bConsentiScontiSuOmaggi Then
						e.Row("ec_scont1") = 0
						e.Row("ec_scont2") = 0
						e.Row("ec_scont3") = 0
						e.Row("ec_scont4") = 0
						e.Row("ec_scont5") = 0
						e.Row("ec_scont6") = 0
						e.Row("ec_scontp") = 0
						e.Row("ec_scontv") = 0
					End If
					e.Row("ec_provv") = 0
					e.Row("ec_provv2") = 0
			End Select
			' Outside promo calculation, every change of ec_stasino clears all twelve ec_codrepr
			' fields, whatever the new value. SettaValoriRiga then runs in every case, even during
			' article validation.
			If Not bInCalcoloPromo Then
				e.Row("ec_codrepr1") = 0
				e.Row("ec_codrepr2") = 0
				e.Row("ec_codrepr3") = 0
				e.Row("ec_codrepr4") = 0
				e.Row("ec_codrepr5") = 0
				e.Row("ec_codrepr6") = 0
				e.Row("ec_codrepr1out") = 0
				e.Row("ec_codrepr2out") = 0
				e.Row("ec_codrepr3out") = 0
				e.Row("ec_codrepr4out") = 0
				e.Row("ec_codrepr5out") = 0
				e.Row("ec_codrepr6out") = 0
			End If
            SettaValoriRiga(e.Row)
			Return True
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
			End If
		End Try
	End Function
	''' <summary>
	''' The new job is read from e.ProposedValue rather than from the row. With a nonzero job, an
	''' existing sub-job is checked against it; with a zero job, the sub-job is blanked. Either way,
	''' a LEGGIDISP event follows.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_commeca(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Dim dttTemp As New DataTable
		Try
			If NTSCInt(e.ProposedValue) <> 0 Then
				If NTSCStr(e.Row("ec_subcommeca")).Trim <> "" Then
					' ValCodiceDb looks up the sub-job in SUBCOMM, passing the proposed job as an
					' extra key. An empty result means the sub-job does not belong to that job, so
					' it is reset to a single space.
					oCldGsre.ValCodiceDb(NTSCStr(e.Row("ec_subcommeca")), strDittaCorrente, "SUBCOMM", "S", "", dttTemp, e.ProposedValue.ToString, "", "")
					If dttTemp.Rows.Count = 0 Then
						e.Row("ec_subcommeca") = " "
					End If
					dttTemp.Clear()
				End If
			Else
                ' The comparison is against a single space without trimming, so an empty string ""
                ' is also rewritten to " ".
                If NTSCStr(e.Row("ec_subcommeca")) <> " " Then
                    e.Row("ec_subcommeca") = " "
                End If
			End If
            ' The message fields are separated by "§", in this order: article, warehouse, phase, job.
            ThrowRemoteEvent(New NTSEventArgs("LEGGIDISP:" & NTSCStr(e.Row("ec_codart")) & "§" & NTSCStr(e.Row("ec_magaz")) & "§" & NTSCStr(e.Row("ec_fase")) & "§" & NTSCStr(e.Row("ec_commeca")), ""))

			Return True
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
			End If
		End Try
	End Function
	''' <summary>
	''' Commercial conditions are reapplied only when the flag becomes "S" and the row has a
	''' non-blank article code. This reads ar_clascon from row 0 of dttArti together with nClscan.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_flprznet(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Try
			If e.ProposedValue.ToString = "S" And NTSCStr(e.Row("ec_codart")).Trim <> "" Then
				SettaCondCommerciali(False, True, False, e.Row, NTSCInt(dttArti.Rows(0).Item("ar_clascon")), nClscan, 0, False)
			End If
			Return True
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
			End If
		End Try
	End Function
	''' <summary>
	''' ec_flprov1mod is set to "S" before the commission value is recomputed, and the handler
	''' returns CalcolaValoreProvvRiga's result.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_provv(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Try
			e.Row("ec_flprov1mod") = "S"
			Return CalcolaValoreProvvRiga(e.Row)
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
			End If
		End Try
	End Function
	''' <summary>
	''' Same as the first commission, but the marker written is ec_flprov2mod.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_provv2(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Try
			e.Row("ec_flprov2mod") = "S"
			Return CalcolaValoreProvvRiga(e.Row)
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
			End If
		End Try
	End Function
	''' <summary>
	''' Totals, row values and an AGGICAMPI event are produced only outside article validation.
	''' ec_flsc1mod is set to "S" in both cases.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_scont1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Try
			If Not bInValidazArtico Then
				CalcolaTotali()
				SettaValoriRiga(e.Row)
				ThrowRemoteEvent(New NTSEventArgs("AGGICAMPI", ""))
			End If
			e.Row("ec_flsc1mod") = "S"
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
			End If
		End Try
	End Function
	''' <summary>
	''' Unlike the first discount, no AGGICAMPI event is raised here. ec_flsc2mod is still set to
	''' "S" even during article validation.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_scont2(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Try
			If Not bInValidazArtico Then
				CalcolaTotali()
				SettaValoriRiga(e.Row)
			End If
			e.Row("ec_flsc2mod") = "S"
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
			End If
		End Try
	End Function
	''' <summary>
	''' Same pattern as the second discount, with ec_flsc3mod as the marker.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_scont3(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Try
			If Not bInValidazArtico Then
				CalcolaTotali()
				SettaValoriRiga(e.Row)
			End If
			e.Row("ec_flsc3mod") = "S"
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
			End If
		End Try
	End Function
	''' <summary>
	''' Same pattern, marking ec_flsc4mod.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_scont4(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Try
			If Not bInValidazArtico Then
				CalcolaTotali()
				SettaValoriRiga(e.Row)
			End If
			e.Row("ec_flsc4mod") = "S"
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
			End If
		End Try
	End Function
	''' <summary>
	''' Same pattern, marking ec_flsc5mod.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_scont5(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Try
			If Not bInValidazArtico Then
				CalcolaTotali()
				SettaValoriRiga(e.Row)
			End If
			e.Row("ec_flsc5mod") = "S"
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
			End If
		End Try
	End Function
	''' <summary>
	''' Same pattern, marking ec_flsc6mod.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_scont6(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Try
			If Not bInValidazArtico Then
				CalcolaTotali()
				SettaValoriRiga(e.Row)
			End If
			e.Row("ec_flsc6mod") = "S"
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
			End If
		End Try
	End Function
	''' <summary>
	''' Recalculates outside article validation, but writes no modification marker and raises no
	''' AGGICAMPI event.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_scontp(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Try
			If Not bInValidazArtico Then
				CalcolaTotali()
				SettaValoriRiga(e.Row)
			End If
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
			End If
		End Try
	End Function
	''' <summary>
	''' Like the first discount, this raises AGGICAMPI after recalculating, but it sets no
	''' modification marker.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_scontv(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Try
			If Not bInValidazArtico Then
				CalcolaTotali()
				SettaValoriRiga(e.Row)
				ThrowRemoteEvent(New NTSEventArgs("AGGICAMPI", ""))
			End If
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
			End If
		End Try
	End Function
	''' <summary>
	''' Outside article validation, totals are recomputed and AGGICAMPI is raised. If the
	''' RetailPrezzo0Enab setting exists and is true, a zero price raises SBLOCCPRZ and any other
	''' price raises BLOCCAPRZ. Afterwards xxo_prezzo and xxo_prezzoivato are refreshed from
	''' ec_prezzo.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_prezzo(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Dim dttTemp As New DataTable
		Try
			If Not bInValidazArtico Then
				CalcolaTotali()
				SettaValoriRiga(e.Row)
				ThrowRemoteEvent(New NTSEventArgs("AGGICAMPI", ""))
			End If
            If LeggiPers("RetailPrezzo0Enab", dttTemp) Then
                ' The setting's val column is used directly as a Boolean condition, and only row 0
                ' is read.
                If dttTemp.Rows(0).Item("val") Then
                    If NTSCDec(e.Row("ec_prezzo")) = 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("SBLOCCPRZ", ""))
                    Else
                        ThrowRemoteEvent(New NTSEventArgs("BLOCCAPRZ", ""))
                    End If
                End If
            End If
			e.Row("ec_flprzmod") = "S"
			' The table is emptied here so the VAT lookup below starts with no rows. The Finally
			' block clears and disposes it again on every exit.
			dttTemp.Clear()
			dttTemp.Dispose()
            e.Row("xxo_prezzo") = NTSCDec(e.Row("ec_prezzo"))
            ' xxo_prezzoivato starts equal to the net price. It keeps that value when the VAT code
            ' is zero, is not found, or has a zero rate.
            e.Row("xxo_prezzoivato") = NTSCDec(e.Row("xxo_prezzo"))
            If NTSCInt(e.Row("ec_codiva")) <> 0 Then
                If oCldGsre.ValCodiceDb(NTSCStr(e.Row("ec_codiva")), strDittaCorrente, "TABCIVA", "N", "", dttTemp, "", "", "") Then
                    If NTSCDec(dttTemp.Rows(0).Item("tb_aliq")) <> 0 Then
                        ' VAT is added and the result is rounded to TrovaNdec(0) decimals.
                        ' Example: with a price of 10 and tb_aliq 22, 10 + 10 * 22 / 100 = 12.2.
                        e.Row("xxo_prezzoivato") = ArrDbl(NTSCDec(e.Row("ec_prezzo")) + (NTSCDec(e.Row("ec_prezzo")) * NTSCDec(dttTemp.Rows(0).Item("tb_aliq")) / 100), oCldGsre.TrovaNdec(0))
                    End If
                End If
            End If
			Return True
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
			End If
		Finally
			dttTemp.Clear()
			dttTemp.Dispose()
		End Try
	End Function

	''' <summary>
	''' A zero index leaves ec_tctaglia as it is.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_tcindtagl(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Dim dttTemp As DataTable
		Try
			If NTSCInt(e.Row("ec_tcindtagl")) <> 0 Then
				dttTemp = GetArticoTaglie(NTSCInt(e.Row("ec_tcindtagl")))
				' The size is copied only when GetArticoTaglie returns exactly two rows, and it is
				' taken from the second row. Any other count leaves the current size unchanged.
				If dttTemp.Rows.Count = 2 Then
					e.Row("ec_tctaglia") = dttTemp.Rows(1)("tb_codtagl")
				End If
			End If
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
			End If
		End Try
	End Function

	''' <summary>
	''' A nonzero promo list reapplies commercial conditions with the first flag set and zero class
	''' arguments. A zero value leaves the row unchanged.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_xxo_listpromo(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Try
			If NTSCInt(e.ProposedValue) <> 0 Then
				SettaCondCommerciali(True, False, False, e.Row, 0, 0, 0, False)
			End If
			Return True
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
			End If
		End Try
	End Function

End Class
