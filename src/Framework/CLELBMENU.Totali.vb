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

    ''' <summary>Stamp duty charged (bCalcolaBolli) when the VAT-exempt part of a document exceeds dSogliaBolli.</summary>
    Protected Const dImportoBolli As Decimal = 2D
    Protected Const dSogliaBolli As Decimal = 77.47D

    ''' <summary>
    ''' Computes the totals of a document (header row and lines) into oTestata and one OutCorpo
    ''' per line; strErr receives a message to show, also on success. Lines are summed by VAT
    ''' code (the exemption nCodese replaces every code) into at most 8 slots; the charges are
    ''' taxed with the VAT code for collection fees (nPeveIvaInc), for stamp duty (nPeveIva15) or,
    ''' for the others or when those are not set, with the code of the largest taxable amount
    ''' (with no code at all, as on a document without lines, they are not totalled).
    ''' Packs and weights are summed from the lines on new documents (and on saved ones with
    ''' bCalcolaColliPesiSuDocAperti); otherwise the header keeps its own.
    ''' </summary>
    Public Overridable Function CalcolaDoc(ByVal strDitta As String, ByVal oclPar As Parametri, ByVal dtrEt As DataRow, ByVal dttEtc As DataTable, _
                                           ByVal dttEc As DataTable, ByRef oTestata As OutTestata, ByRef oCorpo() As OutCorpo, _
                                           ByRef strErr As String) As Boolean
        Try
            oTestata = New OutTestata
            strErr = ""
            Dim dMoltTest As Decimal = (100 - NTSCDec(dtrEt("et_scont1"))) / 100 * (100 - NTSCDec(dtrEt("et_scont2"))) / 100 * (100 - NTSCDec(dtrEt("et_scopag"))) / 100
            Dim bScorpo As Boolean = NTSCStr(dtrEt("et_scorpo")) = "S"
            Dim bRicalcola As Boolean = oclPar.bNew OrElse oclPar.bCalcolaColliPesiSuDocAperti
            Dim nDec As Integer = oApp.NDecImporti
            ' Per VAT code: the net base, or the VAT-inclusive amount when prices include VAT.
            Dim dicIva As New SortedDictionary(Of Integer, Decimal)
            Dim dicContr As New SortedDictionary(Of Integer, Decimal)
            Dim dEsente As Decimal = 0
            Dim dColli As Decimal = 0
            Dim dMassa As Decimal = 0

            With oTestata
                For i As Integer = 0 To dttEc.Rows.Count - 1
                    Dim dtrEc As DataRow = dttEc.Rows(i)
                    If oCorpo IsNot Nothing AndAlso i <= oCorpo.GetUpperBound(0) Then oCorpo(i) = New OutCorpo
                    If dtrEc.RowState = DataRowState.Deleted Then Continue For
                    Dim nCodiva As Integer = If(oclPar.nCodese <> 0, oclPar.nCodese, NTSCInt(dtrEc("ec_codiva")))
                    Dim dValore As Decimal = ValoreRiga(dtrEc, dMoltTest, False, If(bScorpo, AliquotaIva(strDitta, NTSCInt(dtrEc("ec_codiva"))), -1), nDec)
                    .dTotMerce += dValore
                    If dMoltTest <> 0 Then .dTotlordo += ArrDbl(dValore / dMoltTest, nDec)
                    Select Case NTSCStr(dtrEc("ec_stasino"))
                        Case "O", "M", "P" : .dTotomag += dValore
                    End Select
                    .dTotquant += NTSCDec(dtrEc("ec_quant"))
                    dColli += NTSCDec(dtrEc("ec_colli"))
                    If Not (oclPar.bNoPesiSuRigheKitFittizie AndAlso (NTSCStr(dtrEc("ec_flkit")) = "A" OrElse NTSCStr(dtrEc("ec_flkit")) = "T")) Then
                        dMassa += NTSCDec(dtrEc("ec_massakg"))
                    End If
                    If Not oclPar.bNonCalcolaProvvig Then
                        .dTotprov += NTSCDec(dtrEc("ec_vprovv"))
                        .dTotprov2 += NTSCDec(dtrEc("ec_vprovv2"))
                        If NTSCDec(dtrEc("ec_provv")) <> 0 OrElse NTSCDec(dtrEc("ec_provv2")) <> 0 Then .dImpprov += dValore
                    End If
                    If nCodiva = 0 Then Continue For
                    Dim dAliq As Decimal = AliquotaIva(strDitta, nCodiva)
                    Dim dBase As Decimal = dValore
                    If bScorpo Then dBase = ValoreRiga(dtrEc, dMoltTest, True, -1, nDec)
                    If dAliq = 0 Then dEsente += dValore
                    dicIva(nCodiva) = If(dicIva.ContainsKey(nCodiva), dicIva(nCodiva), 0) + dBase
                    Dim nContr As Integer = NTSCInt(dtrEc("ec_controp"))
                    If nContr <> 0 Then dicContr(nContr) = If(dicContr.ContainsKey(nContr), dicContr(nContr), 0) + dValore
                Next

                .dTotcoll = If(oclPar.bCalcolaColli AndAlso bRicalcola, dColli, NTSCDec(dtrEt("et_totcoll")))
                .dPeso = If(oclPar.bCalcPesi AndAlso oclPar.bCalcolaPesoLordo AndAlso bRicalcola, dMassa, NTSCDec(dtrEt("et_peso")))
                .dPesonetto = If(oclPar.bCalcPesi AndAlso oclPar.bCalcolaPesoNetto AndAlso bRicalcola, dMassa, NTSCDec(dtrEt("et_pesonetto")))

                .dSpeinc = NTSCDec(dtrEt("et_speinc"))
                .dSpeacc = NTSCDec(dtrEt("et_speacc"))
                .dBolli = NTSCDec(dtrEt("et_bolli"))
                If oclPar.bCalcolaBolli Then .dBolli = If(dEsente > dSogliaBolli, dImportoBolli, 0)
                ' Collection fees are charged only when there are goods to collect.
                Dim dSpeinc As Decimal = If(.dTotMerce <> 0, .dSpeinc, 0)
                .dTotSpese = dSpeinc + .dSpeacc + NTSCDec(dtrEt("et_speimb")) + .dBolli
                Dim nCodivaPrev As Integer = oclPar.nCodese
                If nCodivaPrev = 0 AndAlso dicIva.Count > 0 Then nCodivaPrev = dicIva.OrderByDescending(Function(kv) kv.Value).First.Key
                AggiungiSpesa(strDitta, dicIva, dSpeinc, If(oclPar.nCodese = 0 AndAlso oclPar.nPeveIvaInc <> 0, oclPar.nPeveIvaInc, nCodivaPrev), bScorpo, nDec)
                AggiungiSpesa(strDitta, dicIva, .dSpeacc + NTSCDec(dtrEt("et_speimb")), nCodivaPrev, bScorpo, nDec)
                AggiungiSpesa(strDitta, dicIva, .dBolli, If(oclPar.nPeveIva15 <> 0, oclPar.nPeveIva15, nCodivaPrev), bScorpo, nDec)

                If dicIva.Count > 8 Then
                    strErr = oApp.Tr(Me, 0, "Il documento ha più di 8 codici IVA")
                    Return False
                End If
                Dim n As Integer = 0
                For Each kv As KeyValuePair(Of Integer, Decimal) In dicIva
                    Dim dAliq As Decimal = AliquotaIva(strDitta, kv.Key)
                    .nCodiva(n) = kv.Key
                    If bScorpo Then
                        .dImponib(n) = ArrDbl(kv.Value * 100 / (100 + dAliq), nDec)
                        .dImposta(n) = kv.Value - .dImponib(n)
                    Else
                        .dImponib(n) = ArrDbl(kv.Value, nDec)
                        .dImposta(n) = ArrDbl(kv.Value * dAliq / 100, nDec)
                    End If
                    .dTotImpon += .dImponib(n)
                    .dTotIva += .dImposta(n)
                    n += 1
                Next
                n = 0
                For Each kv As KeyValuePair(Of Integer, Decimal) In dicContr
                    If n > 19 Then Exit For
                    .nCcontr(n) = kv.Key
                    .dImpocont(n) = kv.Value
                    n += 1
                Next

                .dTotdoc = .dTotImpon + .dTotIva
                .dAbbuono = NTSCDec(dtrEt("et_abbuono"))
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

    ''' <summary>
    ''' The value of a line from its price (bIvato: the VAT-inclusive one), quantity (packs when the
    ''' price is per pack), the quantity its price is for, its discounts and the header discounts
    ''' (dMolt), as the entity's SettaValoriRiga works it out: the totals do not wait for the line's
    ''' value to be refreshed. With dAliqScontv >= 0 the value discount, which includes VAT, is
    ''' taken net of that rate.
    ''' </summary>
    Private Function ValoreRiga(ByVal dtrEc As DataRow, ByVal dMolt As Decimal, ByVal bIvato As Boolean, ByVal dAliqScontv As Decimal, ByVal nDec As Integer) As Decimal
        Dim dQta As Decimal = NTSCDec(dtrEc("ec_quant"))
        If NTSCStr(dtrEc("ec_umprz")) = "S" AndAlso NTSCStr(dtrEc("ec_unmis")).ToUpper <> NTSCStr(dtrEc("ec_ump")).ToUpper Then dQta = NTSCDec(dtrEc("ec_colli"))
        Dim dPerqta As Decimal = NTSCDec(dtrEc("ec_perqta"))
        Dim dValore As Decimal = NTSCDec(dtrEc(If(bIvato, "ec_preziva", "ec_prezzo"))) * dQta / If(dPerqta = 0, 1, dPerqta)
        For Each strSconto As String In {"ec_scont1", "ec_scont2", "ec_scont3", "ec_scont4", "ec_scont5", "ec_scont6", "ec_scontp"}
            dValore = dValore * (100 - NTSCDec(dtrEc(strSconto))) / 100
        Next
        Dim dScontv As Decimal = NTSCDec(dtrEc("ec_scontv"))
        If dAliqScontv >= 0 Then dScontv = ArrDbl(dScontv * 100 / (100 + dAliqScontv), oApp.NDecPrzUn)
        Return ArrDbl(ArrDbl(dValore - dScontv, nDec) * dMolt, nDec)
    End Function

    ''' <summary>Adds a charge to the amount of its VAT code, grossed up when prices include VAT.</summary>
    Private Sub AggiungiSpesa(ByVal strDitta As String, ByVal dicIva As SortedDictionary(Of Integer, Decimal), ByVal dSpesa As Decimal, _
                              ByVal nCodiva As Integer, ByVal bScorpo As Boolean, ByVal nDec As Integer)
        If dSpesa = 0 OrElse nCodiva = 0 Then Return
        If bScorpo Then dSpesa += ArrDbl(dSpesa * AliquotaIva(strDitta, nCodiva) / 100, nDec)
        dicIva(nCodiva) = If(dicIva.ContainsKey(nCodiva), dicIva(nCodiva), 0) + dSpesa
    End Sub

    ''' <summary>The rate of a VAT code (TABCIVA), 0 when unknown.</summary>
    Protected Function AliquotaIva(ByVal strDitta As String, ByVal nCodiva As Integer) As Decimal
        Dim dtt As DataTable = Nothing
        If Not ocldBase.ValCodiceDb(nCodiva.ToString, strDitta, "TABCIVA", "N", "", dtt) Then Return 0
        Return NTSCDec(dtt.Rows(0)("tb_aliq"))
    End Function

    ''' <summary>
    ''' Splits the amount due by payment nCodpaga into instalments: dates, amounts and instalment
    ''' types go into the arrays from index 1; returns the number of instalments (0, with a
    ''' message in strMsg, when the payment is unknown). The terms of TABPAGA give the number,
    ''' type and spacing of the instalments; the charges, and all the VAT with tb_ivaprima "S",
    ''' go on the first instalment, the rounding remainder on the last.
    ''' </summary>
    Public Overridable Function CalcolaScad(ByVal strDitta As String, ByVal nCodpaga As Integer, ByVal strDatrif As String, ByVal dTotfat As Decimal, _
                                            ByVal dTotfatval As Decimal, ByVal dIva As Decimal, ByVal dIvaval As Decimal, ByVal dSpese As Decimal, _
                                            ByVal dSpeseval As Decimal, ByRef strDatsca() As String, ByRef dImpsca() As Decimal, _
                                            ByRef dImpscaval() As Decimal, ByRef nTippaga() As Integer, ByRef strMsg As String, _
                                            ByVal nCodvalu As Integer, ByVal lConto As Integer) As Integer
        Try
            strMsg = ""
            Dim dtt As DataTable = Nothing
            If Not ocldBase.ValCodiceDb(nCodpaga.ToString, strDitta, "TABPAGA", "N", "", dtt) Then
                strMsg = oApp.Tr(Me, 0, "Codice pagamento |" & nCodpaga & "| inesistente")
                Return 0
            End If
            Dim dtrPaga As DataRow = dtt.Rows(0)
            Dim nRate As Integer = Math.Max(1, NTSCInt(dtrPaga("tb_numrate")))
            If nRate > strDatsca.GetUpperBound(0) Then
                strMsg = oApp.Tr(Me, 0, "Il pagamento |" & nCodpaga & "| ha troppe rate")
                Return 0
            End If
            Dim bIvaPrima As Boolean = NTSCStr(dtrPaga("tb_ivaprima")) = "S"
            Dim dtRif As Date = NTSCDate(strDatrif)
            If NTSCInt(dtrPaga("tb_decpaga")) = 2 Then dtRif = New Date(dtRif.Year, dtRif.Month, Date.DaysInMonth(dtRif.Year, dtRif.Month))
            Dim nDec As Integer = oApp.NDecImporti
            If nCodvalu <> 0 AndAlso ocldBase.ValCodiceDb(nCodvalu.ToString, strDitta, "TABVALU", "N", "", dtt) Then nDec = NTSCInt(dtt.Rows(0)("tb_decimp"))
            ' The amounts to spread: what is due less what goes on the first instalment only.
            Dim dRipartito As Decimal = dTotfat - dSpese - If(bIvaPrima, dIva, 0)
            Dim dRipartitoVal As Decimal = dTotfatval - dSpeseval - If(bIvaPrima, dIvaval, 0)
            Dim dSomma As Decimal = 0
            Dim dSommaVal As Decimal = 0
            For i As Integer = 1 To nRate
                strDatsca(i) = dtRif.AddDays(NTSCInt(dtrPaga("tb_ggprima")) + (i - 1) * NTSCInt(dtrPaga("tb_ggrate"))).ToShortDateString
                nTippaga(i) = NTSCInt(dtrPaga("tb_tippaga"))
                If i < nRate Then
                    dImpsca(i) = ArrDbl(dRipartito / nRate, nDec)
                    dImpscaval(i) = ArrDbl(dRipartitoVal / nRate, nDec)
                Else
                    dImpsca(i) = dRipartito - dSomma
                    dImpscaval(i) = dRipartitoVal - dSommaVal
                End If
                dSomma += dImpsca(i)
                dSommaVal += dImpscaval(i)
            Next
            dImpsca(1) += dSpese + If(bIvaPrima, dIva, 0)
            dImpscaval(1) += dSpeseval + If(bIvaPrima, dIvaval, 0)
            Return nRate
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return 0
        End Try
    End Function

    ''' <summary>The payment code of the customer for the given bill/invoice type (0 when none).</summary>
    Public Overridable Function LeggiCodpagaCltipb(ByVal strDitta As String, ByVal lConto As Integer, ByVal nTipobf As Integer) As Integer
        Dim dtt As DataTable = ocldBase.OpenRecordset("SELECT tkt_codpaga FROM CLITIPBF WHERE codditt = @p0 AND tkt_conto = @p1 AND tkt_tipobf = @p2", strDitta, lConto, nTipobf)
        If dtt.Rows.Count = 0 Then Return 0
        Return NTSCInt(dtt.Rows(0)(0))
    End Function

End Class
