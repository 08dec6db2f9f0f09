' Adjusts a sales document's line prices so its grand total matches a requested value, decodes
' EAN128 barcode data into article fields, and forwards a document search to the data layer.
' RettificaTotdoc spreads the difference between current and target totals across eligible rows of
' dttEc in proportion to each row's VAT-inclusive amount. It then calls CalcolaTotali, re-reads
' et_totdoc and puts any leftover rounding difference on the row with the largest ec_valore. The
' EAN128 lookup copies typed values from the table filled by the transcoding call into several
' member fields. CercaDoc adds the company code, optional PC name and store code to the caller's
' filters.
Imports SytaVan.CLN__STD

Partial Public Class CLEREGSRE
    Inherits CLERECORE

#Region " Punto Vendita 2000 "

#Region "Rettifica Totale 1 (prende limposta da quella esistente)"


    '   - Parametri ===========================================
    '   dNewTotDoc      -   nuovo Totale del documento
    '   - Valori ritornati ====================================
    '   ritorna True se sono state effettuate delle modifiche
    '   sulle righe, altrimenti False.
    '   ===========================================================================
    Public Overridable Function RettificaTotdoc(ByVal dNewTotDoc As Decimal) As Boolean
        ' dScarto is current total minus target, so a positive value lowers prices and a negative
        ' one raises them, since every change below is subtracted.
        Dim dScarto As Decimal = 0
        Dim dDeltaPerc As Decimal = 0
        Dim drwArray() As System.Data.DataRow = Nothing
        Dim i As Integer = 0
        Dim tblGROUP As New DataTable
        Dim oGroupBy As New CLEGROUPBY
        Dim dImpon As Decimal = 0
        Dim bTrovato As Boolean = False
        Dim dPrezzoUnitarioEstratto As Decimal = 0
        Dim dTotDaScorporare As Decimal = 0

        Try

            ' differenza fra il totale attuale del documento e il nuovo totale
            dScarto = NTSCDec(dttEt.Rows(0)("et_totdoc")) - dNewTotDoc

            ' dImpon becomes the VAT-inclusive base that each row's share is measured against, and
            ' bTrovato records whether any eligible group exists.
            dImpon = 0
            bTrovato = False

            ' creo tabella per calcolare il totale delle righe da rettificare
            If Not oGroupBy.NTSGroupBy(dttEc, tblGROUP, "Sum(ec_valore) AS TotValori, ec_codiva", "ec_codiva > 0 AND ec_controp > 0 AND ec_stasino = 'S'", "ec_codiva") Then
                RettificaTotdoc = False : Exit Function
            End If
            ' Each group is one VAT code among rows with positive ec_codiva and ec_controp and
            ' ec_stasino 'S'. VAT is computed on the group's summed ec_valore with 2 decimals and
            ' added to it, giving that code's VAT-inclusive total.
            For i = 0 To tblGROUP.Rows.Count - 1
                dImpon += NTSCDec(tblGROUP.Rows(i)("totvalori")) + oCldGsre.CalcolaIva(NTSCDec(tblGROUP.Rows(i)("totvalori")), NTSCInt(tblGROUP.Rows(i)("ec_codiva")), 2)
                bTrovato = True
            Next i
            tblGROUP.Clear()


            ' Without eligible rows nothing can be adjusted; a zero base would also make the
            ' proportional division below divide by zero, so both cases stop with a message and
            ' False.
            If Not bTrovato Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                   128687270845312500, "Non esistono righe su cui poter " & _
                                   "rettificare i prezzi (cioè con codice IVA e contropartita" & _
                                   " maggiori di zero).")))
                RettificaTotdoc = False : Exit Function
            ElseIf dImpon = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                   128687271178750000, "Non esistono elementi per " & _
                                   "rettificare i prezzi in quanto nessuna riga è valorizzata.")))
                RettificaTotdoc = False : Exit Function
            End If

            ' Uses the same filter as the grouping, so the rows' shares add up to the whole
            ' dScarto apart from rounding.
            For Each drw As DataRow In dttEc.Select("ec_codiva > 0 AND ec_controp > 0 AND ec_stasino = 'S'")

                With drw
                    dPrezzoUnitarioEstratto = 0
                    If (dImpon <> 0) Then
                        dTotDaScorporare = NTSCDec(.Item("ec_valore")) + oCldGsre.CalcolaIva(NTSCDec(.Item("ec_valore")), NTSCInt(.Item("ec_codiva")), 2)

                        ' quota dello scarto proporzionale al totale della riga
                        dDeltaPerc = (dScarto * dTotDaScorporare) / (dImpon)

                        ' With et_scorpo 'S' the editable price is VAT-inclusive (ec_preziva), so
                        ' the share is used as is; otherwise VAT is stripped so the change applies
                        ' to the net ec_prezzo.
                        If dttEt.Rows(0)("et_scorpo").ToString = "S" Then
                            dPrezzoUnitarioEstratto = dDeltaPerc
                        Else
                            dPrezzoUnitarioEstratto = RettificaTotdoc_ScorporaImponibile(dDeltaPerc, NTSCInt(.Item("ec_codiva")))
                        End If

                        ' Turns the row's amount change into a unit price change: divide by
                        ' quantity, or by ec_colli when ec_umprz is 'S', multiply by ec_perqta,
                        ' then divide by each (100 - discount)/100 factor. These cover six row
                        ' discounts, two header discounts and et_scopag, so the change survives
                        ' once the discounts are applied again. Example: share 10, quantity 5,
                        ' perqta 1, one 20% discount gives 10 / 5 / 0.8 = 2.5, and 5 × 2.5 × 0.8 =
                        ' 10. A discount of 100 makes a factor zero and the division throws, which
                        ' the Catch handles.
                        If .Item("ec_umprz").ToString <> "S" Then
                            If NTSCDec(.Item("ec_quant")) <> 0 Then
                                dPrezzoUnitarioEstratto = ArrDbl(dPrezzoUnitarioEstratto / NTSCDec(.Item("ec_quant")) * NTSCDec(.Item("ec_perqta")) / ((100 - NTSCDec(.Item("ec_scont1"))) / 100) / ((100 - NTSCDec(.Item("ec_scont2"))) / 100) / ((100 - NTSCDec(.Item("ec_scont3"))) / 100) / ((100 - NTSCDec(.Item("ec_scont4"))) / 100) / ((100 - NTSCDec(.Item("ec_scont5"))) / 100) / ((100 - NTSCDec(.Item("ec_scont6"))) / 100) / ((100 - NTSCDec(dttEt.Rows(0)("et_scont1"))) / 100) / ((100 - NTSCDec(dttEt.Rows(0)("et_scont2"))) / 100) / ((100 - NTSCDec(dttEt.Rows(0)("et_scopag"))) / 100), 6)
                            Else
                                ' A zero quantity (or zero colli) gives no unit base, so the row
                                ' is left unchanged.
                                dPrezzoUnitarioEstratto = 0
                            End If
                        Else
                            If NTSCDec(.Item("ec_colli")) <> 0 Then
                                dPrezzoUnitarioEstratto = ArrDbl(dPrezzoUnitarioEstratto / NTSCDec(.Item("ec_colli")) * NTSCDec(.Item("ec_perqta")) / ((100 - NTSCDec(.Item("ec_scont1"))) / 100) / ((100 - NTSCDec(.Item("ec_scont2"))) / 100) / ((100 - NTSCDec(.Item("ec_scont3"))) / 100) / ((100 - NTSCDec(.Item("ec_scont4"))) / 100) / ((100 - NTSCDec(.Item("ec_scont5"))) / 100) / ((100 - NTSCDec(.Item("ec_scont6"))) / 100) / ((100 - NTSCDec(dttEt.Rows(0)("et_scont1"))) / 100) / ((100 - NTSCDec(dttEt.Rows(0)("et_scont2"))) / 100) / ((100 - NTSCDec(dttEt.Rows(0)("et_scopag"))) / 100), 6)
                            Else
                                dPrezzoUnitarioEstratto = 0
                            End If
                        End If
                    End If

                    ' se ha una differenza significativa ( <> 0 ) applico la differenza
                    If dPrezzoUnitarioEstratto <> 0 Then
                        ' The new price is rounded to the unit-price decimals from
                        ' TrovaNdecSuPrzUn(0). That rounding is one source of the residual handled
                        ' after the loop.
                        If dttEt.Rows(0)("et_scorpo").ToString = "S" Then
                            .Item("ec_preziva") = ArrDbl(NTSCDec(.Item("ec_preziva")) - dPrezzoUnitarioEstratto, oCldGsre.TrovaNdecSuPrzUn(0))
                        Else
                            .Item("ec_prezzo") = ArrDbl(NTSCDec(.Item("ec_prezzo")) - dPrezzoUnitarioEstratto, oCldGsre.TrovaNdecSuPrzUn(0))
                        End If

                        ' AcceptChanges marks the row Unchanged, so the DataTable no longer tracks
                        ' this edit as a pending modification.
                        .AcceptChanges()
                    End If
                End With
            Next

            ' Recomputes totals from the edited rows so et_totdoc can be compared with the target
            ' again.
            CalcolaTotali()

            ' se non c'è più differenza il TOTALE del documento e gia correttamente rettificato
            dScarto = NTSCDec(dttEt.Rows(0)("et_totdoc")) - dNewTotDoc

            ' An exact match after the proportional pass returns True without touching any row
            ' again.
            If dScarto = 0 Then
                RettificaTotdoc = True
                Exit Function
            End If

            ' recupero la differenza residua sulla riga di valore maggiore
            drwArray = dttEc.Select("ec_codiva > 0 AND ec_controp > 0 AND ec_stasino = 'S'", "ec_valore DESC")

            ' The whole residual goes to the eligible row with the highest ec_valore, using the
            ' same VAT and unit-price conversion as the loop. If no eligible row remains, only the
            ' totals are recomputed.
            If drwArray.Length > 0 Then
                With drwArray(0)

                    If dttEt.Rows(0)("et_scorpo").ToString = "S" Then
                        dPrezzoUnitarioEstratto = dScarto
                    Else
                        dPrezzoUnitarioEstratto = RettificaTotdoc_ScorporaImponibile(dScarto, NTSCInt(.Item("ec_codiva")))
                    End If

                    If .Item("ec_umprz").ToString <> "S" Then
                        If NTSCDec(.Item("ec_quant")) <> 0 Then
                            dPrezzoUnitarioEstratto = ArrDbl(dPrezzoUnitarioEstratto / NTSCDec(.Item("ec_quant")) * NTSCDec(.Item("ec_perqta")) / ((100 - NTSCDec(.Item("ec_scont1"))) / 100) / ((100 - NTSCDec(.Item("ec_scont2"))) / 100) / ((100 - NTSCDec(.Item("ec_scont3"))) / 100) / ((100 - NTSCDec(.Item("ec_scont4"))) / 100) / ((100 - NTSCDec(.Item("ec_scont5"))) / 100) / ((100 - NTSCDec(.Item("ec_scont6"))) / 100) / ((100 - NTSCDec(dttEt.Rows(0)("et_scont1"))) / 100) / ((100 - NTSCDec(dttEt.Rows(0)("et_scont2"))) / 100) / ((100 - NTSCDec(dttEt.Rows(0)("et_scopag"))) / 100), 6)
                        Else
                            dPrezzoUnitarioEstratto = 0
                        End If
                    Else
                        If NTSCDec(.Item("ec_colli")) <> 0 Then
                            dPrezzoUnitarioEstratto = ArrDbl(dPrezzoUnitarioEstratto / NTSCDec(.Item("ec_colli")) * NTSCDec(.Item("ec_perqta")) / ((100 - NTSCDec(.Item("ec_scont1"))) / 100) / ((100 - NTSCDec(.Item("ec_scont2"))) / 100) / ((100 - NTSCDec(.Item("ec_scont3"))) / 100) / ((100 - NTSCDec(.Item("ec_scont4"))) / 100) / ((100 - NTSCDec(.Item("ec_scont5"))) / 100) / ((100 - NTSCDec(.Item("ec_scont6"))) / 100) / ((100 - NTSCDec(dttEt.Rows(0)("et_scont1"))) / 100) / ((100 - NTSCDec(dttEt.Rows(0)("et_scont2"))) / 100) / ((100 - NTSCDec(dttEt.Rows(0)("et_scopag"))) / 100), 6)
                        Else
                            dPrezzoUnitarioEstratto = 0
                        End If
                    End If

                    ' se ha una differenza significativa ( <> 0 ) applico la differenza
                    If dPrezzoUnitarioEstratto <> 0 Then
                        If dttEt.Rows(0)("et_scorpo").ToString = "S" Then
                            .Item("ec_preziva") = ArrDbl(NTSCDec(.Item("ec_preziva")) - dPrezzoUnitarioEstratto, oCldGsre.TrovaNdecSuPrzUn(0))
                        Else
                            .Item("ec_prezzo") = ArrDbl(NTSCDec(.Item("ec_prezzo")) - dPrezzoUnitarioEstratto, oCldGsre.TrovaNdecSuPrzUn(0))
                        End If

                        .AcceptChanges()
                    End If


                End With
            End If

            CalcolaTotali()
            ' True is returned even when rounding of this single adjustment leaves a small
            ' difference, since et_totdoc is not checked again.
            RettificaTotdoc = True

        Catch er As Exception

            ' Errors are rethrown as NTSException or sent as a remote event. In the second case
            ' the function ends with its default value False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(er, Me, "", oApp.InfoError, "", False))

            ThrowRemoteEvent(New NTSEventArgs("", GestError(er, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ' Passo 1 : Ricavo Imponibile Scorporato
    '   - Parametri ===========================================
    '   dIvaInclusa     -   valore totale  
    '   nCodiceIva      -   codice iva 
    '   - Valori ritornati ====================================
    '   Ritorna imponibile scorporato
    Public Overridable Function RettificaTotdoc_ScorporaImponibile(ByVal dIvaInclusa As Decimal, ByVal nCodiceIva As Integer) As Decimal
        ' AliquotaIva gives the percentage rate for the code; a zero rate means there is no VAT to
        ' remove, so the value is returned unchanged.
        Dim _Perciva As Decimal = Me.AliquotaIva(nCodiceIva)

        If _Perciva = 0 Then Return dIvaInclusa

        ' Removes VAT from a VAT-inclusive amount, for example 122 at 22% gives 12200 / 122 = 100.
        Return ((dIvaInclusa * CDec(100)) / (CDec(100) + _Perciva))
    End Function
#End Region


    '   - Parametri ===========================================
    '   strIn -   cosa è passato
    '   -  Valori ritornati ====================================
    '   strCodartOut    -   codice articolo interpretato
    '   Funzione pubblica che decodifica l'articolo da EAN128 (strIn)
    Public Overridable Function BeforeColUpdateCodart_TrovaArticoloEAN128(ByVal strIn As String, ByRef strCodartOut As String) As Boolean
        Dim dttDatiBarcode As DataTable = Nothing

        Try

            ' In IsBis mode the raw barcode is taken from oApp.IS_BarcodeRead and the shared value
            ' is reset, so the next read does not reuse it.
            If IsBis() Then
                Me.strEAN128Barcode = oApp.IS_BarcodeRead
                oApp.IS_BarcodeRead = ""
            End If

            ' The transcoding call fills dttDatiBarcode with rows of tipo and valore. On failure,
            ' False is returned and strCodartOut and the member fields keep their previous values.
            If oCleComm.TrascodificaBarcodeEan128(Me.strDittaCorrente, "BSREGSRE", strIn, Me.strEAN128Barcode, dttDatiBarcode) = False Then
                BeforeColUpdateCodart_TrovaArticoloEAN128 = False : Exit Function
            End If

            ' Each value is looked up by its tipo, so a type missing from the barcode data simply
            ' yields the helper's fallback string.
            strCodartOut = Me.BeforeColUpdateCodart_TrovaArticoloEAN128_RitornaDato(dttDatiBarcode, "Articolo")
            Me.nFaseArticoloDaBarcode = NTSCInt(Me.BeforeColUpdateCodart_TrovaArticoloEAN128_RitornaDato(dttDatiBarcode, "Fase"))
            Me.strUnMisDaBarcode = Me.BeforeColUpdateCodart_TrovaArticoloEAN128_RitornaDato(dttDatiBarcode, "UnitaMisura")
            Me.dColliDaBarcode = NTSCDec(Me.BeforeColUpdateCodart_TrovaArticoloEAN128_RitornaDato(dttDatiBarcode, "Colli"))
            Me.dQuantDaBarcode = NTSCDec(Me.BeforeColUpdateCodart_TrovaArticoloEAN128_RitornaDato(dttDatiBarcode, "Quantita"))

            ' Lot, production date, expiry date and serial number stay as strings in member fields
            ' for later steps to use.
            Me.strEAN128Lotto = Me.BeforeColUpdateCodart_TrovaArticoloEAN128_RitornaDato(dttDatiBarcode, "Lotto")
            Me.strEAN128DtProd = Me.BeforeColUpdateCodart_TrovaArticoloEAN128_RitornaDato(dttDatiBarcode, "DataProduzione")
            Me.strEAN128DtScad = Me.BeforeColUpdateCodart_TrovaArticoloEAN128_RitornaDato(dttDatiBarcode, "DataScadenza")
            Me.strEAN128Matric = Me.BeforeColUpdateCodart_TrovaArticoloEAN128_RitornaDato(dttDatiBarcode, "Matricola")

            BeforeColUpdateCodart_TrovaArticoloEAN128 = True
        Catch er As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(er, Me, "", oApp.InfoError, "", False))

            ThrowRemoteEvent(New NTSEventArgs("", GestError(er, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    Public Overridable Function BeforeColUpdateCodart_TrovaArticoloEAN128_RitornaDato(ByVal dttDatiBarcode As DataTable, ByVal strTipo As String) As String
        Dim drwArray() As DataRow

        Try

            ' CStrSQL quotes the type for the DataTable.Select filter; when several rows share a
            ' tipo, the first one's valore is used.
            drwArray = dttDatiBarcode.Select("tipo = " & CStrSQL(strTipo))
            If drwArray.Length > 0 Then Return NTSCStr(drwArray(0)("valore"))
        Catch er As Exception

            If GestErrorCallThrow() Then Throw New NTSException(GestError(er, Me, "", oApp.InfoError, "", False))

            ThrowRemoteEvent(New NTSEventArgs("", GestError(er, Me, "", oApp.InfoError, "", False)))
        End Try

        ' Also reached when no row matches or an exception was reported without being rethrown.
        Return ""

    End Function

#End Region
#Region "Funzioni interne e non interne ad uso Multi Documento"

    Public Overridable Function CercaDoc(ByVal lCliente As Integer, ByVal dtDaData As Date, ByVal dtAData As Date, ByVal lAnno As Integer, ByVal strSerie As String, ByVal lNum As Integer, ByVal bBollaMov As Boolean, ByVal bComanda As Boolean, ByVal bCorrispettivo As Boolean, ByVal bDDT As Boolean, ByVal bFattRicFis As Boolean, ByVal bFattura As Boolean, ByVal bImpClie As Boolean, ByVal bNotaAcc As Boolean, ByVal bPreventivo As Boolean, ByVal bRicFisc As Boolean, ByVal bSoloOperatCorrente As Boolean, ByVal bSoloPcCorrente As Boolean, ByVal nNumSco As Integer, ByRef dttZoom As DataTable) As Boolean
        Dim strNomePcTmp As String = ""

        Try
            ' The current PC name is passed only when the search is limited to this PC; otherwise
            ' strNomePcTmp keeps its initial value.
            If bSoloPcCorrente Then strNomePcTmp = Me.strNomePc
            ' The store code comes from the first row of dttNegozio, so that table must hold at
            ' least one row. dttZoom is filled by the data layer's search.
            If Not oCldGsre.CercaDoc(Me.strDittaCorrente, lCliente, dtDaData, dtAData, lAnno, strSerie, lNum, bBollaMov, bComanda, bCorrispettivo, bDDT, bFattRicFis, bFattura, bImpClie, bNotaAcc, bPreventivo, bRicFisc, bSoloOperatCorrente, strNomePcTmp, nNumSco, NTSCInt(Me.dttNegozio.Rows(0)("tb_codstab")), dttZoom) Then
                Return False
            End If

            Return True
        Catch er As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(er, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(er, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

#End Region

End Class
