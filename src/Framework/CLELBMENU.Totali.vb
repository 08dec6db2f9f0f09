' Document totals and payment instalments.
Partial Public Class CLELBMENU

    ''' <summary>What CalcolaDoc is asked to compute, and the sales/purchase settings it uses.</summary>
    Public Class Parametri
        ''' <summary>The calling program (for example "BSREGSRE").</summary>
        Public strNomProg As String = ""
        Public bNew As Boolean
        Public bDocEmesso As Boolean
        Public bCalcolaBolli As Boolean
        Public bCalcolaColli As Boolean
        Public bCalcolaColliPesiSuDocAperti As Boolean
        Public bCalcolaPesoLordo As Boolean
        Public bCalcolaPesoNetto As Boolean
        Public bCalcPesi As Boolean
        Public bNoPesiSuRigheKitFittizie As Boolean
        Public bNonCalcolaProvvig As Boolean
        Public bSbloccaIva As Boolean
        Public bSegueFatt As Boolean
        Public strCalcolaSpeseTrasp As String = ""
        Public bUsaVettore1perCalcoloSpeseTrasp As Boolean
        Public nGestScostAcconti As Integer
        Public dImpoScostAcconti As Decimal
        Public nCodese As Integer
        Public nPeacIva15 As Integer
        Public nPeacIvainc As Integer
        Public nPeveIva15 As Integer
        Public nPeveIvaInc As Integer
        Public bDeterminaBolliSuOperazEsenti As Boolean
        Public bIncassoTotalePagContanti As Boolean
    End Class

    ''' <summary>
    ''' Header results of CalcolaDoc. The VAT breakdown has 8 slots (index 0 to 7 for
    ''' et_codiva_1..8) and the counterpart breakdown 20 (index 0 to 19 for tm_ccontr_1..20).
    ''' </summary>
    Public Class OutTestata
        Public dTotSpese As Decimal
        Public dTotIva As Decimal
        Public dTotImpon As Decimal
        Public dTotMerce As Decimal
        Public dTotomag As Decimal
        Public dTotcoll As Decimal
        Public dPeso As Decimal
        Public dPesonetto As Decimal
        Public dImpprov As Decimal
        Public dTotprov As Decimal
        Public dTotprov2 As Decimal
        Public dTotlordo As Decimal
        Public dTotdoc As Decimal
        Public dAbbuono As Decimal
        Public dPagato As Decimal
        Public dSpeinc As Decimal
        Public dSpeacc As Decimal
        Public dBolli As Decimal
        ''' <summary>What is left to pay; negative when change is due.</summary>
        Public dRimanenza As Decimal
        Public dTotquant As Decimal
        Public nCodiva(7) As Integer
        Public dImponib(7) As Decimal
        Public dImposta(7) As Decimal
        Public nCcontr(19) As Integer
        Public dImpocont(19) As Decimal
    End Class

    ''' <summary>Line results of CalcolaDoc: one element per line of the document.</summary>
    Public Class OutCorpo
    End Class

    ''' <summary>
    ''' Input and output of CalcolaScad. The instalment arrays are indexed from 1 (slot 0 unused),
    ''' like the instalment-type array passed with them.
    ''' </summary>
    Public Class ParamCalcScad
        Public nCodpaga As Integer
        ''' <summary>Reference date as a short date string.</summary>
        Public strDatrif As String = ""
        Public dTotfat As Decimal
        Public dTotfatval As Decimal
        Public dIva As Decimal
        Public dIvaval As Decimal
        Public dSpese As Decimal
        Public dSpeseval As Decimal
        Public strDatsca(60) As String
        Public dImpsca(60) As Decimal
        Public dImpscaval(60) As Decimal
    End Class

    ''' <summary>
    ''' Computes the totals of a document (header row and lines) into oTestata and one OutCorpo
    ''' per line; strErr receives a message to show, also on success.
    ''' </summary>
    Public Overridable Function CalcolaDoc(ByVal strDitta As String, ByVal oclPar As Parametri, ByVal dtrEt As DataRow, ByVal dttEtc As DataTable, _
                                           ByVal dttEc As DataTable, ByRef oTestata As OutTestata, ByRef oCorpo() As OutCorpo, _
                                           ByRef strErr As String) As Boolean
        Try
            oTestata = New OutTestata
            strErr = ""
            Dim dMoltTest As Decimal = (100 - NTSCDec(dtrEt("et_scont1"))) / 100 * (100 - NTSCDec(dtrEt("et_scont2"))) / 100 * (100 - NTSCDec(dtrEt("et_scopag"))) / 100
            Dim bScorpo As Boolean = NTSCStr(dtrEt("et_scorpo")) = "S"
            Dim nDec As Integer = oApp.NDecImporti
            ' Per VAT code: the net base, or the VAT-inclusive amount when prices include VAT.
            Dim dicIva As New SortedDictionary(Of Integer, Decimal)
            Dim dicContr As New SortedDictionary(Of Integer, Decimal)
            Dim nCodivaSpese As Integer = oclPar.nPeveIva15

            With oTestata
                For Each dtrEc As DataRow In dttEc.Rows
                    If dtrEc.RowState = DataRowState.Deleted Then Continue For
                    Dim dValore As Decimal = NTSCDec(dtrEc("ec_valore"))
                    Dim nCodiva As Integer = If(oclPar.nCodese <> 0, oclPar.nCodese, NTSCInt(dtrEc("ec_codiva")))
                    .dTotMerce += dValore
                    If dMoltTest <> 0 Then .dTotlordo += ArrDbl(dValore / dMoltTest, nDec)
                    Select Case NTSCStr(dtrEc("ec_stasino"))
                        Case "O", "M", "P" : .dTotomag += dValore
                    End Select
                    .dTotquant += NTSCDec(dtrEc("ec_quant"))
                    If oclPar.bCalcolaColli Then .dTotcoll += NTSCDec(dtrEc("ec_colli"))
                    If Not oclPar.bNonCalcolaProvvig Then
                        .dTotprov += NTSCDec(dtrEc("ec_vprovv"))
                        .dTotprov2 += NTSCDec(dtrEc("ec_vprovv2"))
                        If NTSCDec(dtrEc("ec_provv")) <> 0 OrElse NTSCDec(dtrEc("ec_provv2")) <> 0 Then .dImpprov += dValore
                    End If
                    If nCodiva = 0 Then Continue For
                    If nCodivaSpese = 0 Then nCodivaSpese = nCodiva
                    Dim dBase As Decimal = dValore
                    If bScorpo Then
                        If dttEc.Columns.Contains("xxo_valoreiva") AndAlso NTSCDec(dtrEc("xxo_valoreiva")) <> 0 Then
                            dBase = NTSCDec(dtrEc("xxo_valoreiva"))
                        Else
                            dBase = dValore + ArrDbl(dValore * AliquotaIva(strDitta, nCodiva) / 100, nDec)
                        End If
                    End If
                    dicIva(nCodiva) = If(dicIva.ContainsKey(nCodiva), dicIva(nCodiva), 0) + dBase
                    Dim nContr As Integer = NTSCInt(dtrEc("ec_controp"))
                    If nContr <> 0 Then dicContr(nContr) = If(dicContr.ContainsKey(nContr), dicContr(nContr), 0) + dValore
                Next

                ' Charges (collection fees, other charges, packing, stamp duty) are taxed at the
                ' sales settings' VAT code for charges, else at the first line's code.
                .dSpeinc = NTSCDec(dtrEt("et_speinc"))
                .dSpeacc = NTSCDec(dtrEt("et_speacc"))
                .dBolli = NTSCDec(dtrEt("et_bolli"))
                .dTotSpese = .dSpeinc + .dSpeacc + NTSCDec(dtrEt("et_speimb")) + .dBolli
                If .dTotSpese <> 0 AndAlso nCodivaSpese <> 0 Then
                    Dim dSpese As Decimal = .dTotSpese
                    If bScorpo Then dSpese += ArrDbl(dSpese * AliquotaIva(strDitta, nCodivaSpese) / 100, nDec)
                    dicIva(nCodivaSpese) = If(dicIva.ContainsKey(nCodivaSpese), dicIva(nCodivaSpese), 0) + dSpese
                End If

                If dicIva.Count > 8 Then
                    strErr = oApp.Tr(Me, 0, "Il documento ha più di 8 codici IVA")
                    Return False
                End If
                Dim i As Integer = 0
                For Each kv As KeyValuePair(Of Integer, Decimal) In dicIva
                    Dim dAliq As Decimal = AliquotaIva(strDitta, kv.Key)
                    .nCodiva(i) = kv.Key
                    If bScorpo Then
                        .dImponib(i) = ArrDbl(kv.Value * 100 / (100 + dAliq), nDec)
                        .dImposta(i) = kv.Value - .dImponib(i)
                    Else
                        .dImponib(i) = ArrDbl(kv.Value, nDec)
                        .dImposta(i) = ArrDbl(kv.Value * dAliq / 100, nDec)
                    End If
                    .dTotImpon += .dImponib(i)
                    .dTotIva += .dImposta(i)
                    i += 1
                Next
                i = 0
                For Each kv As KeyValuePair(Of Integer, Decimal) In dicContr
                    If i > 19 Then Exit For
                    .nCcontr(i) = kv.Key
                    .dImpocont(i) = kv.Value
                    i += 1
                Next

                .dTotdoc = .dTotImpon + .dTotIva
                .dAbbuono = NTSCDec(dtrEt("et_abbuono"))
                .dPeso = NTSCDec(dtrEt("et_peso"))
                .dPesonetto = NTSCDec(dtrEt("et_pesonetto"))
                ' What is due is the total less the rounding allowance and the free goods. With
                ' bIncassoTotalePagContanti the first payment collects what the second leaves.
                Dim dDovuto As Decimal = .dTotdoc - .dAbbuono - .dTotomag
                .dPagato = If(oclPar.bIncassoTotalePagContanti, dDovuto - NTSCDec(dtrEt("et_pagato2")), NTSCDec(dtrEt("et_pagato")))
                .dRimanenza = dDovuto - .dPagato - NTSCDec(dtrEt("et_pagato2"))
            End With
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>The rate of a VAT code (TABCIVA), 0 when unknown.</summary>
    Protected Function AliquotaIva(ByVal strDitta As String, ByVal nCodiva As Integer) As Decimal
        Dim dtt As DataTable = Nothing
        If Not ocldBase.ValCodiceDb(nCodiva.ToString, strDitta, "TABCIVA", "N", "", dtt) Then Return 0
        Return NTSCDec(dtt.Rows(0)("tb_aliq"))
    End Function

    ''' <summary>
    ''' Splits the amount due by payment nCodpaga into instalments: dates, amounts and instalment
    ''' types go into the arrays from index 1; returns the number of instalments.
    ''' </summary>
    Public Overridable Function CalcolaScad(ByVal strDitta As String, ByVal nCodpaga As Integer, ByVal strDatrif As String, ByVal dTotfat As Decimal, _
                                            ByVal dTotfatval As Decimal, ByVal dIva As Decimal, ByVal dIvaval As Decimal, ByVal dSpese As Decimal, _
                                            ByVal dSpeseval As Decimal, ByRef strDatsca() As String, ByRef dImpsca() As Decimal, _
                                            ByRef dImpscaval() As Decimal, ByRef nTippaga() As Integer, ByRef strMsg As String, _
                                            ByVal nCodvalu As Integer, ByVal lConto As Integer) As Integer
        Throw New NotImplementedException("CalcolaScad")
    End Function

    ''' <summary>The payment code of the customer for the given bill/invoice type (0 when none).</summary>
    Public Overridable Function LeggiCodpagaCltipb(ByVal strDitta As String, ByVal lConto As Integer, ByVal nTipobf As Integer) As Integer
        Dim dtt As DataTable = ocldBase.OpenRecordset("SELECT tkt_codpaga FROM CLITIPBF WHERE codditt = @p0 AND tkt_conto = @p1 AND tkt_tipobf = @p2", strDitta, lConto, nTipobf)
        If dtt.Rows.Count = 0 Then Return 0
        Return NTSCInt(dtt.Rows(0)(0))
    End Function

End Class
