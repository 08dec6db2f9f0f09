' Works out the commercial conditions of a document row (price, discounts, commissions) and the
' values derived from them. SettaCondCommerciali is the entry point: it runs the older routines
' for any part whose legacy switch is on, then filters the remaining requests in
' SettaCondCommerciali_TestPreliminari. It sends a single NTSCondCommerciali request through
' oCleComm.CercaCondCommerciali and writes the results back to the row before SettaValoriRiga
' recomputes the row totals. All methods read the header from the first row of dttEt, so that
' table must hold a row before any call.
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Imports System.Data.SqlClient
Imports SytaVan.CLD__BASE
Imports SytaVan.CLE__BASE
Imports SytaVan.CLD_CORE
Imports SytaVan.CLE_CORE
Imports SytaVan.CLDREGSRE
Imports SytaVan.CLEREGSRE
Imports SytaVan.CLI__STD
Partial Public Class CLEREGSRE
    Inherits CLERECORE
    '-------------------------------------------------------------------------------------------

#Region " Richiami Manuali "

#End Region

    ''' <summary>
    ''' Recomputes a row's value, its VAT-inclusive value, its commission amounts, its net unit
    ''' price and ec_valstat from the prices, discounts and quantities already in the row and the
    ''' header in dttEt. It changes no input field of the row, so it can run again after any of them
    ''' changes.
    ''' </summary>
    Public Overridable Sub SettaValoriRiga(ByVal dtrEC As DataRow)
        Dim dPrezzo As Decimal
        Dim dQta As Decimal
        Dim dScontv As Decimal
        Try
            ' When the header has et_scorpo = "S", the flat discount goes through ScorporaIva with
            ' the row's ec_codiva before it is subtracted from ec_valore.
            If NTSCDec(dtrEC!ec_scontv) <> 0 And NTSCStr(dttEt.Rows(0)!et_scorpo) = "S" Then
                dScontv = ScorporaIva(NTSCDec(dtrEC!ec_scontv), NTSCInt(dtrEC!ec_codiva), 0)
            Else
                dScontv = NTSCDec(dtrEC!ec_scontv)
            End If

            ' The colli count replaces the quantity only when ec_umprz is "S" and ec_unmis differs
            ' from ec_ump, compared without case. Otherwise ec_quant is used.
            If dtrEC!ec_umprz.ToString <> "S" Or dtrEC!ec_unmis.ToString.ToUpper = dtrEC!ec_ump.ToString.ToUpper Then
                dQta = NTSCDec(dtrEC!ec_quant)
            Else
                dQta = NTSCDec(dtrEC!ec_colli)
            End If

            ' The seven percentage discounts are applied in cascade, then the flat discount is
            ' subtracted, then dMoltiplicatoreScontiTestata is applied, with ArrDbl/TrovaNdec(0)
            ' around each stage. For example, prezzo 10, quantity 3, perqta 1, scont1 10 and all
            ' other discounts 0 give 10*3/1*0.9 = 27 before the header multiplier.
            dtrEC!ec_valore = ArrDbl(ArrDbl(NTSCDec(dtrEC!ec_prezzo) * dQta / NTSCDec(dtrEC!ec_perqta) * _
                                     (100 - NTSCDec(dtrEC!ec_scont1)) / 100 * _
                                     (100 - NTSCDec(dtrEC!ec_scont2)) / 100 * _
                                     (100 - NTSCDec(dtrEC!ec_scont3)) / 100 * _
                                     (100 - NTSCDec(dtrEC!ec_scont4)) / 100 * _
                                     (100 - NTSCDec(dtrEC!ec_scont5)) / 100 * _
                                     (100 - NTSCDec(dtrEC!ec_scont6)) / 100 * _
                                     (100 - NTSCDec(dtrEC!ec_scontp)) / 100 - dScontv, oCldCore.TrovaNdec(0)) * dMoltiplicatoreScontiTestata, oCldCore.TrovaNdec(0))

            ' The same cascade on ec_preziva fills xxo_valoreiva only in et_scorpo = "S" mode.
            ' Otherwise the field is zeroed so no earlier value is left in it.
            If NTSCStr(dttEt.Rows(0)!et_scorpo) = "S" Then
                dtrEC!xxo_valoreiva = ArrDbl(ArrDbl(NTSCDec(dtrEC!ec_preziva) * dQta / NTSCDec(dtrEC!ec_perqta) * _
                                         (100 - NTSCDec(dtrEC!ec_scont1)) / 100 * _
                                         (100 - NTSCDec(dtrEC!ec_scont2)) / 100 * _
                                         (100 - NTSCDec(dtrEC!ec_scont3)) / 100 * _
                                         (100 - NTSCDec(dtrEC!ec_scont4)) / 100 * _
                                         (100 - NTSCDec(dtrEC!ec_scont5)) / 100 * _
                                         (100 - NTSCDec(dtrEC!ec_scont6)) / 100 * _
                                         (100 - NTSCDec(dtrEC!ec_scontp)) / 100 - NTSCDec(dtrEC!ec_scontv), oCldCore.TrovaNdec(0)) * dMoltiplicatoreScontiTestata, oCldCore.TrovaNdec(0))
            Else
                dtrEC!xxo_valoreiva = 0
            End If

            ' With ec_flstat = "S", each commission is quantity times ec_provv or ec_provv2.
            ' Otherwise it is a percentage of the value grossed up by the header discount
            ' et_scopag: valore 90, scopag 10 and provv 5 give 90*100/90*5/100 = 5.
            If dtrEC!ec_flstat.ToString = "S" Then
                dtrEC!ec_vprovv = ArrDbl(NTSCDec(dtrEC!ec_quant) * NTSCDec(dtrEC!ec_provv), oCldCore.TrovaNdec(0))
                dtrEC!ec_vprovv2 = ArrDbl(NTSCDec(dtrEC!ec_quant) * NTSCDec(dtrEC!ec_provv2), oCldCore.TrovaNdec(0))
            Else
                ' An et_scopag of exactly 100 would make the divisor zero, so both commission
                ' amounts are set to 0 instead.
                If NTSCDec(dttEt.Rows(0)!et_scopag) <> 100 Then
                    dtrEC!ec_vprovv = ArrDbl(NTSCDec(dtrEC!ec_valore) * 100 / (100 - NTSCDec(dttEt.Rows(0)!et_scopag)) * NTSCDec(dtrEC!ec_provv) / 100, oCldCore.TrovaNdec(0))
                    dtrEC!ec_vprovv2 = ArrDbl(NTSCDec(dtrEC!ec_valore) * 100 / (100 - NTSCDec(dttEt.Rows(0)!et_scopag)) * NTSCDec(dtrEC!ec_provv2) / 100, oCldCore.TrovaNdec(0))
                Else
                    dtrEC!ec_vprovv = 0
                    dtrEC!ec_vprovv2 = 0
                End If
            End If

            If NTSCStr(dttEt.Rows(0)!et_scorpo) = "S" Then
                dPrezzo = NTSCDec(dtrEC!ec_preziva)
            Else
                dPrezzo = NTSCDec(dtrEC!ec_prezzo)
            End If

            ' A zero quantity sets the per-unit flat discount to 0 so the division below cannot
            ' fail.
            If NTSCDec(dtrEC!ec_quant) = 0 Then
                dScontv = 0
            Else
                dScontv = NTSCDec(dtrEC!ec_scontv) / NTSCDec(dtrEC!ec_quant)
            End If

            ' With no quantity, the net price is built from the unit price by the same discount
            ' cascade and rounded with TrovaNdecSuPrzUn. Otherwise it is taken back from the row
            ' value: valore 27, quantity 3 and perqta 1 give 9.
            If NTSCDec(dtrEC!ec_quant) = 0 Then
                dtrEC!xxo_prznet = ArrDbl(ArrDbl(dPrezzo * _
                                      (100 - NTSCDec(dtrEC!ec_scont1)) / 100 * _
                                      (100 - NTSCDec(dtrEC!ec_scont2)) / 100 * _
                                      (100 - NTSCDec(dtrEC!ec_scont3)) / 100 * _
                                      (100 - NTSCDec(dtrEC!ec_scont4)) / 100 * _
                                      (100 - NTSCDec(dtrEC!ec_scont5)) / 100 * _
                                      (100 - NTSCDec(dtrEC!ec_scont6)) / 100 * _
                                      (100 - NTSCDec(dtrEC!ec_scontp)) / 100 - dScontv, oCldCore.TrovaNdecSuPrzUn(0)) * dMoltiplicatoreScontiTestata, oCldCore.TrovaNdecSuPrzUn(0))
            Else
                dtrEC!xxo_prznet = NTSCDec(dtrEC!ec_valore) / NTSCDec(dtrEC!ec_quant) * NTSCDec(dtrEC!ec_perqta)
            End If

            ' ec_valstat is ec_percvst percent of the row value, rounded with the decimals from
            ' oCldGsre rather than oCldCore.
            dtrEC!ec_valstat = ArrDbl(NTSCDec(dtrEC!ec_valore) * NTSCDec(dtrEC!ec_percvst) / 100, oCldGsre.TrovaNdec(0))

        Catch ex As Exception
            ' GestErrorCallThrow chooses whether the error is rethrown as an NTSException or
            ' reported through a remote event, in which case execution continues after the call.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the price for strCodart through the commercial conditions and returns it in
    ''' dPrezzo, then hands it to CalcolaPrezzoIva together with the price list's tb_ivato flag. It
    ''' returns without touching dPrezzo when the code is blank, ec_flkit is "A" or ec_ornum is
    ''' positive.
    ''' </summary>
    Public Overridable Sub CalcolaPrezzo(ByRef dtrEC As DataRow, ByVal strCodart As String, ByVal strVisMemList1 As String, _
                                         ByVal nVisMemNumList As Integer, ByRef dPrezzo As Decimal)
        Dim nCodpromo As Integer
        Dim nListino As Integer
        Dim strIvato As String = "N"
        Dim oCondComm As NTSCondCommerciali
        Try
            If strCodart.Trim = "" Then Return
            If dtrEC!ec_flkit.ToString = "A" Then Return

            ' In bModGPE mode, nCodpromo is -1 and the request is flagged as retail. Otherwise the
            ' row's ec_codtpro is passed as the promotion.
            If bModGPE Then
                nCodpromo = -1
            Else
                nCodpromo = NTSCInt(dtrEC!ec_codtpro)
            End If

            If NTSCInt(dtrEC!ec_ornum) > 0 Then Return

            ' A promotional list on the row (xxo_listpromo other than 0) takes precedence over the
            ' header list et_listino.
            If NTSCInt(dtrEC!xxo_listpromo) = 0 Then
                nListino = NTSCInt(dttEt.Rows(0)!et_listino)
            Else
                nListino = NTSCInt(dtrEC!xxo_listpromo)
            End If

            oCondComm = IstanziaNTSCondCommerciali()
            oCondComm.bCalcolaPrezzo = True
            With oCondComm
                .Input.strDitta = strDittaCorrente
                .Input.strCodart = strCodart
                .Input.lConto = NTSCInt(dttEt.Rows(0)!et_conto)
                .Input.lDestdiv = NTSCInt(dttEt.Rows(0)!et_coddest)
                .Input.nListino = nListino
                .Input.bGestionePrezzi = bGestionePrezzi
                .Input.strUnmis = NTSCStr(dtrEC!ec_unmis)
                .Input.strUmp = NTSCStr(dtrEC!ec_ump)
                .Input.nFase = NTSCInt(dtrEC!ec_fase)
                .Input.strTipoval = "P"
                .Input.bConspromo = True
                .Input.nCodpromo = nCodpromo
                If bModGPE Then .Input.bRetail = True
                .Input.dtDatdoc = NTSCDate(dttEt.Rows(0)!et_datcom)
                .Input.bPrezziPerUnmis = (NTSCStr(dtrEC!ec_umprz) = "S")
                .Input.bConsideraPrezziUnmis = True
                .Input.dQuant = NTSCDec(dtrEC!ec_quant)
                .Input.dColli = NTSCDec(dtrEC!ec_colli)
            End With

            oCleComm.CercaCondCommerciali(oCondComm)
            dPrezzo = oCondComm.OutputPrezzo.dPrezzo

            ' dttList is read after GetListino(nListino). When it has no rows, strIvato stays "N"
            ' and the row count of 0 is passed on to CalcolaPrezzoIva.
            GetListino(nListino)
            If dttList.Rows.Count > 0 Then strIvato = NTSCStr(dttList.Rows(0)!tb_ivato)
            CalcolaPrezzoIva(dttList.Rows.Count, strIvato, dtrEC, dPrezzo)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the lookup and write-back ran. It returns False when the preliminary tests
    ''' reject the row, and also when an error is reported through the remote event, because the
    ''' function then ends without a Return.
    ''' </summary>
    Public Overridable Function SettaCondCommerciali(ByVal bSettaPrezzo As Boolean, ByVal bSettaSconti As Boolean, ByVal bSettaProvv As Boolean, _
                                                     ByVal dtrEc As DataRow, ByVal nClascon As Integer, ByVal nClscan As Integer, _
                                                     ByVal lTipoOperazPrz As Integer, ByVal bDaCodart As Boolean) As Boolean
        Dim dttArtico As DataTable = Nothing
        Dim oCondComm As NTSCondCommerciali
        Try
            ' Each part served by a legacy routine has its flag cleared, so the shared lookup
            ' below handles only the parts that remain.
            If bSettaPrezzo AndAlso (bUsaVecchiaSettaPrezzo OrElse oCleComm.bUsaVecchiaCercaPrezzo) Then
                SettaPrezzo(dtrEc, NTSCStr(dtrEc!ec_codart), strVisMemList1, nVisMemNumList, lTipoOperazPrz)
                bSettaPrezzo = False
            End If
            If bSettaSconti AndAlso (bUsaVecchiaSettaSconti OrElse oCleComm.bUsaVecchiaCercaSconti) Then
                SettaSconti(dtrEc, nClascon, nClscan)
                bSettaSconti = False
            End If
            If bSettaProvv AndAlso (bUsaVecchiaSettaProvvigioni OrElse oCleComm.bUsaVecchiaCercaProvvigioni) Then
                SettaProvvigioni(dtrEc, bDaCodart)
                bSettaProvv = False
            End If

            ' dttArtico is passed to ValidaCodiceArticolo and later handed to the preparation and
            ' price steps.
            ValidaCodiceArticolo(NTSCStr(dtrEc!ec_codart), "", dttArtico)

            ' The flags are passed ByRef, so the tests can switch off individual parts before the
            ' request is built.
            If Not SettaCondCommerciali_TestPreliminari(bSettaPrezzo, bSettaSconti, bSettaProvv, dtrEc, lTipoOperazPrz, bDaCodart) Then Return False

            oCondComm = SettaCondCommerciali_PreparaInformazioni(bSettaPrezzo, bSettaSconti, bSettaProvv, dtrEc, dttArtico, nClascon, nClscan)

            oCleComm.CercaCondCommerciali(oCondComm)

            ' lTipoOperazPrz = 1 forces the price step even after the price flag was cleared.
            If bSettaPrezzo OrElse lTipoOperazPrz = 1 Then SettaCondCommerciali_SettaPrezzo(oCondComm, dtrEc, lTipoOperazPrz, dttArtico)
            If bSettaSconti Then SettaCondCommerciali_SettaSconti(oCondComm, dtrEc)
            If bSettaProvv Then SettaCondCommerciali_SettaProvv(oCondComm, dtrEc)

            ' While bInValidazArtico is set, totals and row values are not recomputed here.
            If Not bInValidazArtico Then
                CalcolaTotali()
                SettaValoriRiga(dtrEc)
            End If

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Checks whether a row should receive commercial conditions and clears, through the ByRef
    ''' flags, each part that does not apply. The result is True if any part remains or
    ''' lTipoOperazPrz is 1.
    ''' </summary>
    Public Overridable Function SettaCondCommerciali_TestPreliminari(ByRef bSettaPrezzo As Boolean, ByRef bSettaSconti As Boolean, ByRef bSettaProvv As Boolean, _
                                                                     ByVal dtrEc As DataRow, ByVal lTipoOperazPrz As Integer, ByVal bDaCodart As Boolean) As Boolean
        Try
            If NTSCStr(dtrEc!ec_codart).Trim = "" Then Return False
            If dtrEc!ec_flkit.ToString = "A" Then Return False
            If NTSCInt(dtrEc!ec_ornum) > 0 Then Return False

            If NTSCStr(dtrEc!ec_matric).Contains("VVVVV") Then bSettaPrezzo = False

            ' A gift-card row gets its price from SettaPrezzoGiftCard instead of the shared
            ' lookup.
            If bSettaPrezzo AndAlso NTSCStr(dtrEc!xxo_gift) = "S" Then
                SettaPrezzoGiftCard(dtrEc)
                bSettaPrezzo = False
            End If

            ' Commissions are dropped when the header has neither et_codagen nor et_codagen2.
            If NTSCInt(dttEt.Rows(0)!et_codagen) = 0 AndAlso NTSCInt(dttEt.Rows(0)!et_codagen2) = 0 Then bSettaProvv = False

            If lTipoOperazPrz <> 0 Then bSettaPrezzo = False

            ' Unless the call comes from an article-code change, commissions are kept only if at
            ' least one non-zero agent passes AgenteGestitoSCPR for the current company.
            If Not bDaCodart Then
                If Not ((NTSCInt(dttEt.Rows(0)!et_codagen) <> 0 AndAlso oCleComm.AgenteGestitoSCPR(strDittaCorrente, NTSCInt(dttEt.Rows(0)!et_codagen))) OrElse _
                        (NTSCInt(dttEt.Rows(0)!et_codagen2) <> 0 AndAlso oCleComm.AgenteGestitoSCPR(strDittaCorrente, NTSCInt(dttEt.Rows(0)!et_codagen2)))) Then
                    bSettaProvv = False
                End If
            End If

            Return bSettaPrezzo OrElse bSettaSconti OrElse bSettaProvv OrElse lTipoOperazPrz = 1
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

End Class
