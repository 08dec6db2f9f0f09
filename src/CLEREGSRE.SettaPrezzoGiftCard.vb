' Writes prices, discounts and commissions onto rows of dttEc, taking header values from the first
' row of dttEt. The special-price helpers fill either ec_prezzo or ec_preziva, depending on
' bListiniSpecialiIvati. They pass the amount through ScorporaIva or AggiungiIva when the list and
' the target column differ. Gift-card rows (xxo_gift other than 'N') are either zeroed in bulk or
' recomputed one by one through SettaPrezzoGiftCard, whose behaviour switches on
' bInVenditaGiftCard and et_scorpo. SettaSconti and SettaProvvigioni delegate lookups to oCleComm
' and copy results back only when the lookup returns True, and every method uses the same handler,
' which rethrows as NTSException or reports through ThrowRemoteEvent according to
' GestErrorCallThrow.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP


Partial Public Class CLEREGSRE
    Inherits CLERECORE

    'Classi di Comunicazione ' @@@ Servono solo per scrivere sconti e provvigioni (ma anche scadenze, cliente, clifo)

    'PREZZI

    Public Overridable Sub SettaPrezzo_PrezzoSpeciale_NoScorporo(ByRef dPrezzo As Decimal, ByRef dtrEc As DataRow, ByVal lCodiva As Integer)
        ' Leaves ec_preziva at zero and puts the amount in ec_prezzo. When special lists are
        ' taxed, the amount first goes through ScorporaIva with the caller-supplied lCodiva. That
        ' call also receives dTotIva, which is not read afterwards.
        Try
            Dim dTotIva As Decimal

            dtrEc.Item("ec_preziva") = 0

            If bListiniSpecialiIvati Then
                dtrEc.Item("ec_prezzo") = ScorporaIva(dPrezzo, lCodiva, dTotIva) 'N.B. lo faccio solo x ogni riga di EC, non di Giohe.
            Else
                dtrEc.Item("ec_prezzo") = dPrezzo
            End If

        Catch ex As Exception
            ' In the event path the Sub just returns, so ec_preziva may already be zero while
            ' ec_prezzo was not written.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of the method above for the gross column: ec_prezzo is not touched. The tax code
    ''' is read from the row's own ec_codiva rather than from a parameter, so that column must
    ''' already be set on the row.
    ''' </summary>
    Public Overridable Sub SettaPrezzo_PrezzoSpeciale_Scorporo(ByRef dPrezzo As Decimal, ByRef dtrEc As DataRow)
        Try
            If bListiniSpecialiIvati Then
                dtrEc.Item("ec_preziva") = dPrezzo '@@@ Solo in caso in cui il listino scorpora l'iva
            Else
                dtrEc.Item("ec_preziva") = AggiungiIva(dPrezzo, NTSCInt(dtrEc.Item("ec_codiva"))) 'N.B. lo faccio solo x ogni riga di EC, non di Giohe. 
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Clears both price columns of every gift-card row. It is skipped entirely while
    ''' bInVenditaGiftCard is set, so rows priced by SettaPrezzoGiftCard in sale mode keep their
    ''' value.
    ''' </summary>
    Public Overridable Function AzzeraPrezziGiftCard() As Boolean
        Dim oDtrEcGift() As DataRow

        Try
            If bInVenditaGiftCard Then Return True

            oDtrEcGift = Me.dttEc.Select("xxo_gift <> 'N'")

            For nCiclo As Integer = 0 To oDtrEcGift.Length - 1
                oDtrEcGift(nCiclo).Item("ec_prezzo") = 0
                oDtrEcGift(nCiclo).Item("ec_preziva") = 0
            Next

            Return True
        Catch ex As Exception
            ' When the error is raised as an event instead of thrown, execution falls off the end
            ' of the Function and the caller receives False; the same holds for the other Boolean
            ' functions here.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Recomputes each gift-card row through SettaPrezzoGiftCard and is skipped during gift-card
    ''' sale and while bInApertura is set. The per-row Boolean result is ignored, so a row that
    ''' fails with a message still lets this return True.
    ''' </summary>
    Public Overridable Function RisettaPrezziGiftCard() As Boolean
        Dim oDtrEcGift() As DataRow

        Try
            If bInVenditaGiftCard Or bInApertura Then Return True

            oDtrEcGift = Me.dttEc.Select("xxo_gift <> 'N'")

            For nCiclo As Integer = 0 To oDtrEcGift.Length - 1
                SettaPrezzoGiftCard(oDtrEcGift(nCiclo))
            Next

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function

    Public Overridable Function SettaPrezzoGiftCard(ByVal dtrEc As DataRow) As Boolean
        Dim dTotaleGiftCard As Decimal
        Dim dTotaleGiftCardIva As Decimal
        Dim dtt_GiftCard As New DataTable

        Try

            ' Sale mode: the value ag_valore is read from ARTICOGIFT for the row's article,
            ' filtered on the current company.
            If bInVenditaGiftCard Then
                'Estraggo il valore della giftcard (aggiungo il filtro sull'azienda corrente)
                oCldGsre.ValCodiceDb(NTSCStr(dtrEc.Item("ec_codart")), strDittaCorrente, "ARTICOGIFT", "S", , dtt_GiftCard)

                ' With no matching record the row keeps its prices and the caller gets False after
                ' the message event.
                If dtt_GiftCard.Rows.Count = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129992861179103921, "Non è stato possibile identificare il valore della Gift Card")))
                    Return False
                End If

                ' The target column follows et_scorpo: 'N' writes ec_prezzo and anything else
                ' writes ec_preziva. A conversion happens only when bGiftCardNoIvata disagrees
                ' with that column: a non-taxed value goes through AggiungiIva for ec_preziva, and
                ' a taxed one through ScorporaIva for ec_prezzo.
                If bGiftCardNoIvata Then
                    If NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "N" Then
                        dtrEc.Item("ec_prezzo") = dtt_GiftCard.Rows(0).Item("ag_valore")
                    Else
                        dtrEc.Item("ec_preziva") = AggiungiIva(NTSCDec(dtt_GiftCard.Rows(0).Item("ag_valore")), NTSCInt(dtrEc.Item("ec_codiva")))
                    End If
                Else
                    If NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "N" Then
                        dtrEc.Item("ec_prezzo") = ScorporaIva(NTSCDec(dtt_GiftCard.Rows(0).Item("ag_valore")), NTSCInt(dtrEc.Item("ec_codiva")))
                    Else
                        dtrEc.Item("ec_preziva") = dtt_GiftCard.Rows(0).Item("ag_valore")
                    End If
                End If
            Else
                ' Outside sale mode the row holds a negative or zero amount that offsets what
                ' remains to pay. xx_dapagare already includes this row, so subtracting its
                ' current amount gives the total before the card. For example, xx_dapagare 30 with
                ' ec_preziva -20 gives 50, whatever amount an earlier call had written.
                If NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "S" Then
                    'Totale giftcard (in ivato, ricalcolato perchè se il foglio si sbilancia modifica i prezzi)
                    dTotaleGiftCardIva = NTSCDec(dttEt.Rows(0).Item("xx_dapagare")) - NTSCDec(dtrEc.Item("ec_preziva"))

                    'Da usare in caso di avanzo
                    If dTotaleGiftCardIva < NTSCDec(dtrEc.Item("xxo_giftresiva")) Then
                        ' Residue above the total, e.g. xxo_giftresiva 80 against 50. With
                        ' xxo_giftasaldo 'N' the row becomes -50 and nothing is left to pay;
                        ' otherwise the row is set to 0.
                        If NTSCStr(dtrEc.Item("xxo_giftasaldo")) = "N" Then
                            If NTSCDec(dtrEc.Item("ec_preziva")) <> dTotaleGiftCardIva Then dtrEc.Item("ec_preziva") = -dTotaleGiftCardIva
                        Else
                            If NTSCDec(dtrEc.Item("ec_preziva")) <> 0 Then dtrEc.Item("ec_preziva") = 0
                        End If
                    Else
                        ' Total at least equal to the residue, e.g. 100 against 80: the whole
                        ' residue is applied, the row becomes -80 and 20 remains to pay.
                        If NTSCDec(dtrEc.Item("ec_preziva")) <> NTSCDec(dtrEc.Item("xxo_giftresiva")) Then dtrEc.Item("ec_preziva") = -NTSCDec(dtrEc.Item("xxo_giftresiva"))
                    End If

                Else
                    'Totale giftcard (in scorporo, ricalcolato perchè se il foglio si sbilancia modifica i prezzi)
                    dTotaleGiftCard = NTSCDec(dttEt.Rows(0).Item("xx_dapagare")) - NTSCDec(dtrEc.Item("ec_prezzo"))

                    'Da usare in caso di avanzo
                    If dTotaleGiftCard < NTSCDec(dtrEc.Item("xxo_giftres")) Then
                        ' Same rules as the taxed branch, applied to ec_prezzo with xxo_giftres in
                        ' place of xxo_giftresiva.
                        If NTSCStr(dtrEc.Item("xxo_giftasaldo")) = "N" Then
                            If NTSCDec(dtrEc.Item("ec_prezzo")) <> dTotaleGiftCard Then dtrEc.Item("ec_prezzo") = -dTotaleGiftCard
                        Else
                            If NTSCDec(dtrEc.Item("ec_prezzo")) <> 0 Then dtrEc.Item("ec_prezzo") = 0
                        End If
                    Else
                        If NTSCDec(dtrEc.Item("ec_prezzo")) <> NTSCDec(dtrEc.Item("xxo_giftres")) Then dtrEc.Item("ec_prezzo") = -NTSCDec(dtrEc.Item("xxo_giftres"))
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Fills the six discount columns of a row from oCleComm.CercaSconti, then recalculates totals
    ''' unless bInValidazArtico is set. Kit rows flagged 'A', rows with a blank article code and
    ''' rows with ec_ornum above zero are left untouched.
    ''' </summary>
    Public Overridable Sub SettaSconti(ByRef dtrEC As DataRow, ByVal nClascon As Integer, ByVal nClscan As Integer)

        Dim nScont1 As Decimal = 0
        Dim nScont2 As Decimal = 0
        Dim nScont3 As Decimal = 0
        Dim nScont4 As Decimal = 0
        Dim nScont5 As Decimal = 0
        Dim nScont6 As Decimal = 0
        Dim lNumOr As Integer = 0

        Dim strCodart As String = NTSCStr(dtrEC("ec_codart"))
        Dim nCodTipoProgetto As Integer

        Try

            If dtrEC("ec_flkit").ToString = "A" Then Exit Sub
            If strCodart.Trim = "" Then Exit Sub

            If NTSCInt(dtrEC("ec_ornum")) > 0 Then Exit Sub

            ' Under bModGPE the project-type argument is forced to -1; otherwise it comes from
            ' ec_codtpro.
            If bModGPE Then
                nCodTipoProgetto = -1
            Else
                nCodTipoProgetto = NTSCInt(dtrEC("ec_codtpro"))
            End If

            'leggo eventuale clascon dal reparto
            If NTSCStr(dttReparto.Rows(0).Item("tb_flpresco")) = "R" Then nClscan = NTSCInt(dttReparto.Rows(0).Item("tb_clascon"))

            ' The discount columns are overwritten only when the lookup returns True. nScperqta,
            ' the header customer, date and list, and the row quantity and ec_flprznet all feed
            ' the search.
            If oCleComm.CercaSconti(strDittaCorrente, strCodart, NTSCInt(dttEt.Rows(0).Item("et_conto")), nClascon, nClscan, "P", True, nCodTipoProgetto, NTSCDate(dttEt.Rows(0).Item("et_datcom")), NTSCDec(dtrEC("ec_quant")), nScont1, nScont2, nScont3, nScont4, nScont5, nScont6, lNumOr, NTSCStr(dtrEC("ec_flprznet")), , , nScperqta, , , , " ", NTSCInt(dttEt.Rows(0).Item("et_listino"))) Then
                    dtrEC.Item("ec_scont1") = nScont1
                    dtrEC.Item("ec_scont2") = nScont2
                    dtrEC.Item("ec_scont3") = nScont3
                    dtrEC.Item("ec_scont4") = nScont4
                    dtrEC.Item("ec_scont5") = nScont5
                    dtrEC.Item("ec_scont6") = nScont6
            End If

            If Not bInValidazArtico Then CalcolaTotali()

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        Finally
            ' Finally also runs after the early Exit Sub lines and after a handled error, so
            ' nScperqta is reset to 2 on every call while bForzaLetturaScontiQta is set.
            If bForzaLetturaScontiQta Then
                nScperqta = 2
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Computes commissions for up to two header agents: et_codagen goes into ec_provv and
    ''' et_codagen2 into ec_provv2, and an agent whose code is zero is skipped. The same exclusions
    ''' as SettaSconti apply. The row's ec_scont1 to ec_scont6, the header et_scont1 and et_scont2,
    ''' and ec_prezzo feed the lookup, so discounts and price should be set first.
    ''' </summary>
    Public Overridable Sub SettaProvvigioni(ByRef dtrEC As DataRow, Optional ByVal bDaCodart As Boolean = False)

        Dim nCiclo As Integer
        Dim nCodProv As Integer
        Dim nCodAge As Integer
        Dim strCodart As String = dtrEC.Item("ec_codart").ToString
        Dim strErrProv As String = ""
        Dim nProvv As Decimal
        Dim nProvv1 As Integer
        Dim nProvv2 As Decimal
        Dim nClascon As Integer

        Try
            If dtrEC.Item("ec_flkit").ToString = "A" Then Exit Sub
            If strCodart = "" Then Exit Sub
            If NTSCInt(dtrEC.Item("ec_ornum")) > 0 Then Exit Sub

            ' nClascon here carries the project-type value (-1 under bModGPE), not a discount
            ' class.
            If bModGPE Then
                nClascon = -1
            Else
                nClascon = NTSCInt(dtrEC.Item("ec_codtpro"))
            End If

            For nCiclo = 1 To 2

                If nCiclo = 1 Then
                    nCodAge = NTSCInt(dttEt.Rows(0).Item("et_codagen"))
                Else
                    nCodAge = NTSCInt(dttEt.Rows(0).Item("et_codagen2"))
                End If

                If nCodAge > 0 Then
                    ' With bDaCodart the lookup uses that project type and needs dttArti to hold
                    ' at least one row for ar_claprov. Otherwise it runs only for agents accepted
                    ' by AgenteGestitoSCPR and only when dttArti has rows, and it passes 0 as
                    ' project type.
                    If bDaCodart Then
                        nProvv = 0

                        nCodProv = NTSCInt(dttArti.Rows(0).Item("ar_claprov"))

                        If oCleComm.CercaProvv(strDittaCorrente, strCodart, NTSCInt(dttEt.Rows(0).Item("et_conto")), nCodProv, nClpran, "P", True, nClascon, NTSCDate(dttEt.Rows(0).Item("et_datcom")), nCodAge, NTSCDec(dtrEC.Item("ec_scont1")), NTSCDec(dtrEC.Item("ec_scont2")), NTSCDec(dtrEC.Item("ec_scont3")), NTSCDec(dtrEC.Item("ec_scont4")), NTSCDec(dtrEC.Item("ec_scont5")), NTSCDec(dtrEC.Item("ec_scont6")), NTSCDec(dttEt.Rows(0).Item("et_scont1")), NTSCDec(dttEt.Rows(0).Item("et_scont2")), NTSCDec(dtrEC.Item("ec_prezzo")), "", NTSCDec(dtrEC.Item("ec_quant")), nProvv, strErrProv, nProvv1, nProvv2, "") Then
                            ' First agent: nProvv2 takes precedence over nProvv when it is
                            ' nonzero.
                            If nCiclo = 1 Then
                                If nProvv2 <> 0 Then
                                    dtrEC.Item("ec_provv") = nProvv2
                                Else
                                    dtrEC.Item("ec_provv") = nProvv
                                End If
                            Else
                                ' Second agent: nProvv2 is used, and ec_flstat is set to 'S', only
                                ' when the first agent got no commission. For example, ec_provv 0
                                ' and nProvv2 4 give ec_provv2 4 and ec_flstat 'S', while ec_provv
                                ' 3 makes ec_provv2 take nProvv.
                                If NTSCDec(dtrEC.Item("ec_provv")) = 0 And nProvv2 <> 0 Then
                                    dtrEC.Item("ec_flstat") = "S"
                                    dtrEC.Item("ec_provv2") = nProvv2
                                Else
                                    dtrEC.Item("ec_provv2") = nProvv
                                End If
                            End If
                        End If

                        ' A message returned in strErrProv is shown as an event and does not stop
                        ' the loop over agents.
                        If strErrProv <> "" Then ThrowRemoteEvent(New NTSEventArgs("", strErrProv))
                    Else
                        If oCleComm.AgenteGestitoSCPR(strDittaCorrente, nCodAge) Then

                            If dttArti.Rows.Count > 0 Then
                                nCodProv = NTSCInt(dttArti.Rows(0).Item("ar_claprov"))

                                nProvv = 0

                                If oCleComm.CercaProvv(strDittaCorrente, strCodart, NTSCInt(dttEt.Rows(0).Item("et_conto")), nCodProv, nClpran, "P", True, 0, NTSCDate(dttEt.Rows(0).Item("et_datcom")), nCodAge, NTSCDec(dtrEC.Item("ec_scont1")), NTSCDec(dtrEC.Item("ec_scont2")), NTSCDec(dtrEC.Item("ec_scont3")), NTSCDec(dtrEC.Item("ec_scont4")), NTSCDec(dtrEC.Item("ec_scont5")), NTSCDec(dtrEC.Item("ec_scont6")), NTSCDec(dttEt.Rows(0).Item("et_scont1")), NTSCDec(dttEt.Rows(0).Item("et_scont2")), NTSCDec(dtrEC.Item("ec_prezzo")), "", NTSCDec(dtrEC.Item("ec_quant")), nProvv, strErrProv, nProvv1, nProvv2, "") Then
                                    If nCiclo = 1 Then
                                        If nProvv2 <> 0 Then
                                            dtrEC.Item("ec_provv") = nProvv2
                                        Else
                                            dtrEC.Item("ec_provv") = nProvv
                                        End If
                                    Else
                                        If NTSCDec(dtrEC.Item("ec_provv")) = 0 And nProvv2 <> 0 Then
                                            dtrEC.Item("ec_flstat") = "S"
                                            dtrEC.Item("ec_provv2") = nProvv2
                                        Else
                                            dtrEC.Item("ec_provv2") = nProvv
                                        End If
                                    End If
                                End If

                                If strErrProv <> "" Then ThrowRemoteEvent(New NTSEventArgs("", strErrProv))
                            End If
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Sub

End Class
