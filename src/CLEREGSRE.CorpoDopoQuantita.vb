' Edits to a document body row (the CORPO table) are propagated here to the columns that depend on
' them. Packages, unit of measure and the three measures recompute the quantity through
' oCleComm.ConvQuantUMP, and codes "D" and "M" skip conversion by copying packages straight into
' quantity. A quantity change recomputes the masses, can recompute packages in reverse, can reset
' the order balance flag, and refreshes totals and price bands. A phase change unlinks the order
' row, a VAT-inclusive price is scorporated, and a value change refreshes the margin. All handlers
' share dttArti, dttEt and state flags, and return True only when no exception escapes.
Option Strict Off
Option Explicit On

Partial Public Class CLEREGSRE
    Inherits CLERECORE


    ''' <summary>
    ''' Recomputes ec_quant from ec_colli when both article and unit are filled, then reports any
    ''' fields returned by the conversion to the client through a remote event.
    ''' </summary>
    Public Overridable Function AfterColUpdate_CORPO_ec_colli(sender As System.Object, e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim bRet As Boolean = Nothing
        Dim dQuant As Decimal = Nothing
        Dim strListCampi As String = ""

        Try

            ' The flag bInValidazQuant short-circuits the handler with success, so nothing here
            ' overwrites the quantity while a quantity validation is running.
            If bInValidazQuant = True Then
                bRet = True
                Return bRet
            End If

            If Not e.Row.Item("ec_codart").ToString() = "" And Not e.Row.Item("ec_unmis").ToString() = "" Then

                ' lNoModifQuantSuColli = 0 always recomputes, and -1 recomputes only while the
                ' quantity is still zero. For example, -1 with ec_quant = 5 leaves the quantity
                ' untouched, and any other value never recomputes.
                If (lNoModifQuantSuColli = 0) OrElse (lNoModifQuantSuColli = -1 And CLN__STD.NTSCDec(e.Row("ec_quant")) = 0) Then

                    ' An article must already be loaded in dttArti. When bModTCO is set, the
                    ' article must also have ar_codtagl = 0, otherwise no conversion is done.
                    If dttArti.Rows.Count > 0 AndAlso (Not bModTCO Or CLN__STD.NTSCInt(dttArti.Rows(0)("ar_codtagl")) = 0) Then

                        ' CODICI SPECIALI: M E D
                        If e.Row.Item("ec_codart").ToString() = "D" Or e.Row.Item("ec_codart").ToString() = "M" Then
                            ' For the special codes, packages and quantity are the same number, so
                            ' no unit conversion is looked up.
                            e.Row("ec_quant") = e.Row("ec_colli")
                        Else
                            ' The conversion takes packages in ec_unmis plus the three measures
                            ' and writes the result into dQuant, rounded with oApp.NDecQta
                            ' decimals. A False result forces the quantity to 0 instead of keeping
                            ' a stale value.
                            If oCleComm.ConvQuantUMP(strDittaCorrente, e.Row.Item("ec_codart").ToString(), e.Row.Item("ec_unmis").ToString(), CLN__STD.NTSCDec(e.Row.Item("ec_colli")), CLN__STD.NTSCDec(e.Row.Item("ec_misura1")), CLN__STD.NTSCDec(e.Row.Item("ec_misura2")), CLN__STD.NTSCDec(e.Row.Item("ec_misura3")), dQuant, Nothing, strListCampi, oApp.NDecQta, ".", ".", -1D, ".", -1D, ".", ".") Then
                                e.Row("ec_quant") = dQuant
                            Else
                                e.Row("ec_quant") = 0
                            End If

                            ' A non-empty strListCampi is forwarded as a message event, whether or
                            ' not the conversion succeeded.
                            If Not strListCampi = "" Then ThrowRemoteEvent(New NTSEventArgs("", strListCampi))
                        End If

                    End If
                End If
            End If

            bRet = True

        Catch ex As Exception

            ' When GestErrorCallThrow is set the error is rethrown wrapped, otherwise it is raised
            ' as a remote event. Either way bRet keeps its default False and that is returned.
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try
        Return bRet
    End Function


    ''' <summary>
    ''' On a phase change, recomputes commercial conditions, unlinks the row from any originating
    ''' order and asks the client to reread availability.
    ''' </summary>
    Public Overridable Function AfterColUpdate_CORPO_ec_fase(sender As System.Object, e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim bRet As Boolean = Nothing

        Try

            ' The row is passed with zero class parameters, and only the first of the three
            ' recompute flags is set.
            SettaCondCommerciali(True, False, False, e.Row, 0, 0, 0, False)

            ' The user is warned first, then every order reference is cleared and the balance flag
            ' is set to "C", so the row no longer counts against that order line.
            If CLN__STD.NTSCInt(e.Row.Item("ec_ornum")) > 0 Then 'se riga da ordine

                'se l'utente ha cambiato la fase azzero i riferimenti all'ordine
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128679575051406250, "Il cambio della fase articolo di questa riga, comporta l'eliminazione di ogni riferimento alla riga d'ordine indicata.")))
                e.Row.Item("ec_ortipo") = " "
                e.Row.Item("ec_oranno") = 0
                e.Row.Item("ec_orserie") = " "
                e.Row.Item("ec_ornum") = 0
                e.Row.Item("ec_orriga") = 0
                e.Row.Item("ec_salcon") = "C"

            End If

            ' The command after "LEGGIDISP:" packs article, warehouse, phase and job in that
            ' order, separated by "§", and the receiver must split it the same way.
            ThrowRemoteEvent(New NTSEventArgs("LEGGIDISP:" & CLN__STD.NTSCStr(e.Row("ec_codart")) & "§" & CLN__STD.NTSCStr(e.Row("ec_magaz")) & "§" & CLN__STD.NTSCStr(e.Row("ec_fase")) & "§" & CLN__STD.NTSCStr(e.Row("ec_commeca")), ""))


            bRet = True

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' The unit of measure drives three steps: the quantity is recomputed, prices and row values
    ''' are refreshed for normal articles, and finally measures are copied from the article.
    ''' </summary>
    Public Overridable Function AfterColUpdate_CORPO_ec_unmis(sender As System.Object, e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim bRet As Boolean = Nothing
        Dim dQuant As Decimal = Nothing
        Dim strListCampi As String = ""

        Try

            ' For the special codes the primary unit simply follows the entered unit, because they
            ' have no article unit table.
            If e.Row.Item("ec_codart").ToString() = "D" Or e.Row.Item("ec_codart").ToString() = "M" Then
                e.Row.Item("ec_ump") = e.Row.Item("ec_unmis")
            End If
            ' This is the same lNoModifQuantSuColli rule as the packages handler: 0 always
            ' recomputes and -1 recomputes only while the quantity is zero.
            If (lNoModifQuantSuColli = 0) OrElse (lNoModifQuantSuColli = -1 And CLN__STD.NTSCDec(e.Row("ec_quant")) = 0) Then

                ' CODICI SPECIALI: M E D
                If e.Row.Item("ec_codart").ToString() = "D" Or e.Row.Item("ec_codart").ToString() = "M" Then
                    e.Row("ec_quant") = e.Row("ec_colli")
                Else

                    ' Rev. 21.0 Problema conversione articoli normali quando convertire dalla prima e.row.item("ec_unmis") che pero' potrebbe non essere l'ump dell'articolo
                    If CLN__STD.NTSCInt(e.Row.Item("xxo_codtagl")) = 0 Then
                        ' The conversion runs only when xxo_codtagl is zero. Rows with a size code
                        ' keep their current quantity after a unit change.
                        If oCleComm.ConvQuantUMP(strDittaCorrente, e.Row.Item("ec_codart").ToString(), e.Row.Item("ec_unmis").ToString(), CLN__STD.NTSCDec(e.Row.Item("ec_colli")), CLN__STD.NTSCDec(e.Row.Item("ec_misura1")), CLN__STD.NTSCDec(e.Row.Item("ec_misura2")), CLN__STD.NTSCDec(e.Row.Item("ec_misura3")), dQuant, Nothing, strListCampi, oApp.NDecQta, ".", ".", -1D, ".", -1D, ".", ".") Then
                            e.Row("ec_quant") = dQuant
                        Else
                            e.Row("ec_quant") = 0
                        End If
                        If Not strListCampi = "" Then ThrowRemoteEvent(New NTSEventArgs("", strListCampi))
                    End If
                End If

            End If

            ' Price and row-value refresh is skipped for "D" and "M".
            If Not (e.Row.Item("ec_codart").ToString() = "D" Or e.Row.Item("ec_codart").ToString() = "M") Then

                'aggiorno i prezzi
                If bGestionePrezzi Then
                    ' The article is reread into dttArti so that SettaCondCommerciali reads the
                    ' current article's ar_clascon. If no row comes back, Rows(0) raises and the
                    ' Catch handles it.
                    ValidaCodiceArticolo(e.Row.Item("ec_codart").ToString(), "", dttArti)
                    SettaCondCommerciali(True, True, False, e.Row, CLN__STD.NTSCInt(dttArti.Rows(0).Item("ar_clascon")), nClscan, 0, False)
                End If

                ' Row values are recomputed from the quantity and prices set above, so this call
                ' must follow them.
                SettaValoriRiga(e.Row)

            End If

            ' This runs for every code, including "D" and "M".
            RiportaMisuraDaArtico(e.Row, True)
            bRet = True

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' A quantity change recomputes discounts, masses, packages (optionally), the order balance
    ''' flag, totals and price bands. The order matters, because totals use the values set just
    ''' before.
    ''' </summary>
    Public Overridable Function AfterColUpdate_CORPO_ec_quant(sender As System.Object, e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim bRet As Boolean = Nothing
        Dim dQuantOrd As Decimal = Nothing
        Dim dQuantPrp As Decimal = Nothing
        Dim dMassaUmix As Decimal = Nothing
        Dim strListCampi As String = ""
        Dim strArtCodice As String = ""

        Try

            ' A zero quantity clears ec_scontv before anything else, including when article or
            ' unit is blank.
            If CLN__STD.NTSCDec(e.Row("ec_quant")) = 0 Then
                e.Row("ec_scontv") = 0
            End If

            ' Blank article or unit skips everything up to the price band update; the codes are
            ' trimmed here before testing.
            If Not CLN__STD.NTSCStr(e.Row.Item("ec_codart")).Trim() = "" And Not CLN__STD.NTSCStr(e.Row.Item("ec_unmis")).Trim() = "" Then

                ValidaCodiceArticolo(e.Row.Item("ec_codart").ToString(), strArtCodice, dttArti)

                ' An unknown article returns success at once, which also skips
                ' AggiornaFasciaPrezzoSconti and the AGGICAMPI event.
                If dttArti.Rows.Count = 0 Then
                    bRet = True
                    Return bRet
                End If


                ' When nPrperqta or nScperqta equals 1, the matching price or discount recompute
                ' flag is passed as False. The whole call is skipped while the article is being
                ' validated.
                If Not bInValidazArtico Then SettaCondCommerciali(Not (nPrperqta = 1), Not (nScperqta = 1), False, e.Row, CLN__STD.NTSCInt(dttArti.Rows(0).Item("ar_clascon")), nClscan, 0, False)

                ' The net mass uses the proposed quantity times the article net weight, for
                ' example 4 × 2.5 = 10 kg.
                e.Row.Item("ec_massakg") = (CLN__STD.NTSCDec(e.ProposedValue) * CLN__STD.NTSCDec(dttArti.Rows(0).Item("ar_pesonet")))

                If Not e.Row.Item("ec_codart").ToString() = "D" And Not e.Row.Item("ec_codart").ToString() = "M" Then
                    ' For normal articles the second mass comes from converting the quantity in
                    ' the primary unit, while for "D" and "M" it equals the quantity.
                    oCleComm.ConvQuantUMIntra2(strDittaCorrente, e.Row.Item("ec_codart").ToString(), e.Row.Item("ec_ump").ToString(), CLN__STD.NTSCDec(e.Row.Item("ec_quant")), CLN__STD.NTSCDec(e.Row.Item("ec_misura1")), CLN__STD.NTSCDec(e.Row.Item("ec_misura2")), CLN__STD.NTSCDec(e.Row.Item("ec_misura3")), dMassaUmix, 3)
                    e.Row("ec_massaum2") = dMassaUmix
                Else
                    e.Row("ec_massaum2") = e.Row("ec_quant")
                End If


                ' The reverse conversion writes ec_colli from the quantity only when
                ' bModifColliSuQuant is set and the entered unit is non-empty and differs from the
                ' primary one. A failed conversion leaves ec_colli unchanged.
                If bModifColliSuQuant Then
                    If Not e.Row.Item("ec_ump").ToString() = e.Row.Item("ec_unmis").ToString() And Not e.Row.Item("ec_unmis").ToString() = "" Then
                        If oCleComm.ConvQuantUM(strDittaCorrente, e.Row.Item("ec_codart").ToString(), e.Row.Item("ec_ump").ToString(), CLN__STD.NTSCDec(e.Row.Item("ec_quant")), CLN__STD.NTSCDec(e.Row.Item("ec_misura1")), CLN__STD.NTSCDec(e.Row.Item("ec_misura2")), CLN__STD.NTSCDec(e.Row.Item("ec_misura3")), e.Row.Item("ec_unmis").ToString(), dQuantOrd, strListCampi, oApp.NDecQta, ".", ".", -1D, ".", -1D, ".", ".") Then
                            e.Row("ec_colli") = dQuantOrd
                        End If

                        If Not strListCampi = "" Then ThrowRemoteEvent(New NTSEventArgs("", strListCampi))
                    End If
                End If


                ' se presente la riga d'ordine, verifco che la quantità evasa non siasuperiore alla quantità ordinata
                If CLN__STD.NTSCInt(e.Row("ec_ornum")) > 0 Then 'se riga da ordine
                    ' dQuantPrp receives the quantity held by the referenced order line.
                    oCldGsre.GetQtaOrdine(strDittaCorrente, CLN__STD.NTSCStr(e.Row("ec_ortipo")), CLN__STD.NTSCInt(e.Row("ec_oranno")), CLN__STD.NTSCStr(e.Row("ec_orserie")), CLN__STD.NTSCInt(e.Row("ec_ornum")), CLN__STD.NTSCInt(e.Row("ec_orriga")), dQuantPrp)

                    ' If the proposed quantity is below that order quantity, the balance flag
                    ' becomes "C". A larger or equal quantity leaves it as it was.
                    If CLN__STD.NTSCDec(e.ProposedValue) < dQuantPrp Then
                        e.Row("ec_salcon") = "C"
                    End If
                End If

                If Not bInValidazArtico Then
                    ' Totals are recomputed before the row values, and both are skipped during
                    ' article validation.
                    Call CalcolaTotali()
                    SettaValoriRiga(e.Row)

                End If

            End If

            ' This runs whenever the article checks did not return early, even when article or
            ' unit is blank.
            AggiornaFasciaPrezzoSconti(e.Row)

            '_____________________________________________
            ' Valutare ma sembra che non ci sia piu' la form master
            ' So che la form master ha necessiatà dei valori ma dovra essere lei a trasferirli
            ' Qui faccio questa per fare in modo di aggiornare nel cambio riga la form master
            '_____________________________________________
            '(lo faccio perchè in questo struttura la form master è SEMPRE INPUT OUTPUT)
            If Not bInValidazArtico Then ThrowRemoteEvent(New NTSEventArgs("AGGICAMPI", ""))

            '_____________________________________________


            bRet = True

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' A change to measure 1 reconverts packages into quantity, but only for normal articles.
    ''' </summary>
    Public Overridable Function AfterColUpdate_CORPO_ec_misura1(sender As System.Object, e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim bRet As Boolean = Nothing
        Dim dQuant As Decimal = Nothing
        Dim strListCampi As String = ""
        Dim bConvert As Boolean = False

        Try


            ' SOLO PER I DOCUMENTI COMMERCIALI
            If Not e.Row.Item("ec_codart").ToString() = "D" And Not e.Row.Item("ec_codart").ToString() = "M" Then
                If oCleComm.ConvQuantUMP(strDittaCorrente, e.Row.Item("ec_codart").ToString(), e.Row.Item("ec_unmis").ToString(), CLN__STD.NTSCDec(e.Row.Item("ec_colli")), CLN__STD.NTSCDec(e.Row.Item("ec_misura1")), CLN__STD.NTSCDec(e.Row.Item("ec_misura2")), CLN__STD.NTSCDec(e.Row.Item("ec_misura3")), dQuant, bConvert, strListCampi, oApp.NDecQta, ".", ".", -1D, ".", -1D, ".", ".") Then
                    ' The quantity is overwritten only when the conversion reports through
                    ' bConvert that measures actually took part. A failed conversion sets the
                    ' quantity to 0.
                    If bConvert Then e.Row("ec_quant") = dQuant
                Else
                    e.Row("ec_quant") = 0
                End If


                If Not strListCampi = "" Then ThrowRemoteEvent(New NTSEventArgs("", strListCampi))
            End If


            bRet = True

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' The logic is identical to the measure 1 handler, here triggered by measure 2.
    ''' </summary>
    Public Overridable Function AfterColUpdate_CORPO_ec_misura2(sender As System.Object, e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim bRet As Boolean = Nothing
        Dim dQuant As Decimal = Nothing
        Dim strListCampi As String = ""
        Dim bConvert As Boolean = False

        Try


            ' SOLO PER I DOCUMENTI COMMERCIALI
            If Not e.Row.Item("ec_codart").ToString() = "D" And Not e.Row.Item("ec_codart").ToString() = "M" Then
                If oCleComm.ConvQuantUMP(strDittaCorrente, e.Row.Item("ec_codart").ToString(), e.Row.Item("ec_unmis").ToString(), CLN__STD.NTSCDec(e.Row.Item("ec_colli")), CLN__STD.NTSCDec(e.Row.Item("ec_misura1")), CLN__STD.NTSCDec(e.Row.Item("ec_misura2")), CLN__STD.NTSCDec(e.Row.Item("ec_misura3")), dQuant, bConvert, strListCampi, oApp.NDecQta, ".", ".", -1D, ".", -1D, ".", ".") Then
                    If bConvert Then e.Row("ec_quant") = dQuant
                Else
                    e.Row("ec_quant") = 0
                End If


                If Not strListCampi = "" Then ThrowRemoteEvent(New NTSEventArgs("", strListCampi))
            End If

            bRet = True

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' The logic is identical to the measure 1 handler, here triggered by measure 3.
    ''' </summary>
    Public Overridable Function AfterColUpdate_CORPO_ec_misura3(sender As System.Object, e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim bRet As Boolean = Nothing
        Dim dQuant As Decimal = Nothing
        Dim strListCampi As String = ""
        Dim bConvert As Boolean = False

        Try


            ' SOLO PER I DOCUMENTI COMMERCIALI
            If Not e.Row.Item("ec_codart").ToString() = "D" And Not e.Row.Item("ec_codart").ToString() = "M" Then
                If oCleComm.ConvQuantUMP(strDittaCorrente, e.Row.Item("ec_codart").ToString(), e.Row.Item("ec_unmis").ToString(), CLN__STD.NTSCDec(e.Row.Item("ec_colli")), CLN__STD.NTSCDec(e.Row.Item("ec_misura1")), CLN__STD.NTSCDec(e.Row.Item("ec_misura2")), CLN__STD.NTSCDec(e.Row.Item("ec_misura3")), dQuant, bConvert, strListCampi, oApp.NDecQta, ".", ".", -1D, ".", -1D, ".", ".") Then
                    If bConvert Then e.Row("ec_quant") = dQuant
                Else
                    e.Row("ec_quant") = 0
                End If


                If Not strListCampi = "" Then ThrowRemoteEvent(New NTSEventArgs("", strListCampi))
            End If

            bRet = True

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try
        Return bRet
    End Function


    ''' <summary>
    ''' With the header set to scorporo ("S"), the net price is derived from the VAT-inclusive price
    ''' and the row's VAT code. The row is always marked as having a manually changed price.
    ''' </summary>
    Public Overridable Function AfterColUpdate_CORPO_ec_preziva(sender As System.Object, e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim bRet As Boolean = Nothing

        Try

            ' This reads dttEt.Rows(0), so the document header must be loaded before this handler
            ' runs.
            If dttEt.Rows(0).Item("et_scorpo").ToString = "S" Then
                e.Row.Item("ec_prezzo") = ScorporaIva(CLN__STD.NTSCDec(e.Row.Item("ec_preziva")), CLN__STD.NTSCInt(e.Row.Item("ec_codiva")), 0D)
            End If
            ' The flag is set even without scorporo, so later price recomputation can tell the
            ' price was entered by hand.
            e.Row.Item("ec_flprzmod") = "S"

            bRet = True

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' A value change recomputes commercial conditions with only the third flag set, then refreshes
    ''' the margin unless the document is still loading.
    ''' </summary>
    Public Overridable Function AfterColUpdate_CORPO_ec_valore(sender As System.Object, e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim bRet As Boolean = Nothing

        Try

            SettaCondCommerciali(False, False, True, e.Row, 0, 0, 0, False)

            ' While bCaricamentoDocumento is set, only the conditions are recomputed. The margin
            ' is skipped but success is still returned.
            If bCaricamentoDocumento Then
                bRet = True
                Return bRet
            End If

            ' The margin and markup are computed for this row using the header's et_datcom as the
            ' reference date.
            CalcolaMargineRicarico(e.Row, CLN__STD.NTSCDate(dttEt.Rows(0).Item("et_datcom")))
            bRet = True

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try
        Return bRet
    End Function

End Class
