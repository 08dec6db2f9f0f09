' Writes one document row as semicolon-terminated command lines for a cash-register file, using
' the StreamWriter the caller passes in. Rows that are empty, excluded or summary promotions are
' skipped; summary promotion rows are copied into the ByRef dttPromoDiPiede table instead of
' written. For a kept row, the article line comes first, then at most one discount or surcharge
' line, then a COUP or COST line for the row's gift or value amount. The code reads class state
' (dttEt, dttEc, dttPromo, dMoltiplicatoreScontiTestata, bModGPE, bVenditaGiftCardSarema) and sets
' bRigaAggiuntaSarema once a row has gone all the way through. Errors are either thrown as
' NTSException or raised as a remote event, and in the second case the function returns False.
Imports System.IO
Imports SytaVan.CLN__STD

Partial Public Class CLEREGSRE

    Inherits CLERECORE


    ''' <summary>
    ''' Returns True when the row was written or deliberately skipped. Returns False when the
    ''' preliminary test rejects the row or an error is raised as a remote event. Lines written to
    ''' w1 before a failure stay in the writer.
    ''' </summary>
    Public Overridable Function GeneraFileSarema_CreaFile(ByVal dtrT As DataRow _
                                                         , ByVal bEsponiValoreNetto As Boolean _
                                                         , ByVal bScontiAValore As Boolean _
                                                         , ByVal nMaxCharDesArt As Integer _
                                                         , ByVal dttRegistratore As DataTable _
                                                         , ByRef dttPromoDiPiede As DataTable _
                                                         , ByRef w1 As StreamWriter _
                                                         ) As Boolean
        Dim dttPromoSuPrimoSconto As DataTable = New DataTable '19/07/2012
        ' dValSconto collects the percentage discounts and dValMaggiorazione the ec_scontv value.
        ' Both are reset to zero before the checks.
        Dim dValSconto As Decimal
        Dim dValMaggiorazione As Decimal

        ''
        Dim dPreINETTO As Decimal
        Dim dScontoVAL As Decimal

        '*** ind.all.: controlla se è deciso di passare gli sconti  come valore forzatamente ***********
        Dim bScontiSuValore As Boolean = True

        Try
            ' A zero quantity or ec_stasino "N" ends the row as handled, with nothing written and
            ' bRigaAggiuntaSarema left unchanged.
            If NTSCDec(dtrT("ec_quant")) = 0 OrElse NTSCStr(dtrT("ec_stasino")) = "N" Then
                GeneraFileSarema_CreaFile = True
                Exit Function
            End If

            ''0)Chk_6; 04/07/2006
            'Nel caso la config.registr. disponga lo scarto del valore su articolo
            'Della riga nella quale compaiono scarti 
            'devono essere eliminati dal Sottocerbo
            If NTSCStr(dttRegistratore.Rows(0).Item("tb_cfgchk6")) = "S" AndAlso NTSCDec(dtrT("ec_preziva")) = 0 Then
                GeneraFileSarema_CreaFile = True
                Exit Function
            End If

            'codice aggiunto per i punti fidelity
            If NTSCStr(dtrT("ec_tiporiga")) = "S" AndAlso (bModGPE) Then
                'nel caso in cui si stia facendo il documento riepilogativo
                'riempio la tabella dei promo attivati a piede, che sarà utilizzata poi 
                'per i punti fedeltà
                If dttPromoDiPiede.Rows.Count = 0 Then
                    ' Replacing the empty table with a clone of dttEc gives it the same columns as
                    ' dtrT, so the ItemArray copy lines up column for column. Because the
                    ' parameter is ByRef, the caller receives the new table and later calls append
                    ' to it.
                    dttPromoDiPiede = dttEc.Clone
                End If
                ' Adding a blank row and then overwriting all its values copies dtrT's data
                ' without moving dtrT out of its own table.
                dttPromoDiPiede.Rows.Add()
                dttPromoDiPiede.Rows(dttPromoDiPiede.Rows.Count - 1).ItemArray = dtrT.ItemArray
                ' Returns before any output, so no article line is written for a summary promotion
                ' row.
                Return True
            End If

            ' A failing preliminary test ends the row with False and no output.
            If Not (GeneraFileSarema_CreaFile_TestPreliminari(bEsponiValoreNetto, dtrT, dPreINETTO)) Then
                'Esclusioni per la situazione Registratore(di qualsiasi marca)
                'Es. Nel caso di integrazione di TipoSconto 'V' Sarema non accetta
                '    gestione separata degli sconti su Riga ,Testata,Pagamento e Totale 
                '    quest'ultimo, che NON deve essere inserito in quanto estraneo ai prezzi
                '     art.
                GeneraFileSarema_CreaFile = False
                Exit Function
            End If
            ' A negative dPreINETTO ends the row as handled, with nothing written.
            If dPreINETTO < 0 Then Return True

            ''****** se già su 'ScontiAValore': niente da 'eliminare'*********************************
            If bScontiAValore Then
                ' With discounts already passed as values, the percentage/accumulator form below
                ' is never used, and the computed value lines are written instead.
                bScontiSuValore = False
            Else
                ''***********02/08/2012
                'nel caso in cui la conita gettoni e tutti gli sconti siano a valore
                'verifico che tutti gli sconti abbiano un valore espresso
                'nel caso ci siano sconti con percentuali verificate che la config gettoni sia
                'espressa sul valore, o che siano njegozi con riepilogativi
                'peculiarietà che determina l'esportazione degli sconti con percentuale
                bScontiSuValore = True
                dValSconto = 0
                dValMaggiorazione = 0
                'sconto su testata se percentuale porta a BScontiSuvalore = f
                bScontiSuValore = GeneraFileSarema_CreaFile_VerificaScontroSingolo(NTSCDec(dttEt.Rows(0).Item("et_scont1")), dValSconto)
                If bScontiSuValore Then bScontiSuValore = GeneraFileSarema_CreaFile_VerificaScontroSingolo(NTSCDec(dttEt.Rows(0).Item("et_scont2")), dValSconto)
                If bScontiSuValore Then bScontiSuValore = GeneraFileSarema_CreaFile_VerificaScontroSingolo(NTSCDec(dttEt.Rows(0).Item("et_scopag")), dValSconto)
                'sconto su riga se percentuale porta a BScontiSuvalore = f
                If bScontiSuValore Then bScontiSuValore = GeneraFileSarema_CreaFile_VerificaScontroSingolo(NTSCDec(dtrT("ec_scont1")), dValSconto)
                If bScontiSuValore Then bScontiSuValore = GeneraFileSarema_CreaFile_VerificaScontroSingolo(NTSCDec(dtrT("ec_scont2")), dValSconto)
                If bScontiSuValore Then bScontiSuValore = GeneraFileSarema_CreaFile_VerificaScontroSingolo(NTSCDec(dtrT("ec_scont3")), dValSconto)
                If bScontiSuValore Then bScontiSuValore = GeneraFileSarema_CreaFile_VerificaScontroSingolo(NTSCDec(dtrT("ec_scont4")), dValSconto)
                If bScontiSuValore Then bScontiSuValore = GeneraFileSarema_CreaFile_VerificaScontroSingolo(NTSCDec(dtrT("ec_scont5")), dValSconto)
                If bScontiSuValore Then bScontiSuValore = GeneraFileSarema_CreaFile_VerificaScontroSingolo(NTSCDec(dtrT("ec_scont6")), dValSconto)
                If bScontiSuValore Then bScontiSuValore = GeneraFileSarema_CreaFile_VerificaScontroSingolo(NTSCDec(dtrT("ec_scontp")), dValSconto)
                ' The return value for ec_scontv is ignored. ec_scontv can only switch the mode
                ' off through the next check, when both accumulators end up nonzero.
                Call GeneraFileSarema_CreaFile_VerificaScontroSingolo(NTSCDec(dtrT("ec_scontv")), dValMaggiorazione)
                If dValSconto <> 0 AndAlso dValMaggiorazione <> 0 Then bScontiSuValore = False
            End If

            ' The article line is written before any discount, gift or value line of this call, so
            ' those lines follow the item they refer to.
            Call GeneraFileSarema_ScriviArticolo(dtrT, nMaxCharDesArt, _
                                     bEsponiValoreNetto, dPreINETTO, False, w1)

            ' When every header and row discount is zero, no discount line is written.
            If NTSCDec(dttEt.Rows(0).Item("et_scont1")) = 0 AndAlso NTSCDec(dttEt.Rows(0).Item("et_scont2")) = 0 AndAlso NTSCDec(dttEt.Rows(0).Item("et_scopag")) = 0 AndAlso _
             NTSCDec(dtrT("ec_scont1")) = 0 AndAlso NTSCDec(dtrT("ec_scont2")) = 0 AndAlso NTSCDec(dtrT("ec_scont3")) = 0 AndAlso NTSCDec(dtrT("ec_scont4")) = 0 AndAlso NTSCDec(dtrT("ec_scont5")) = 0 AndAlso NTSCDec(dtrT("ec_scont6")) = 0 AndAlso NTSCDec(dtrT("ec_scontv")) = 0 AndAlso NTSCDec(dtrT("ec_scontp")) = 0 Then
                'senza sconti 
            Else

                ' Discount lines are also left out when the net value is already shown, for
                ' negative quantities under register option tb_cfgchk1, and for ec_stasino X, O, M
                ' or P, whose amount is written further down.
                If Not (bEsponiValoreNetto = True OrElse (NTSCDec(dtrT("ec_quant")) < 0 AndAlso (NTSCStr(dttRegistratore.Rows(0).Item("tb_cfgchk1")) = "S")) OrElse _
                    (NTSCStr(dtrT("ec_stasino")) = "X" OrElse NTSCStr(dtrT("ec_stasino")) = "O" OrElse NTSCStr(dtrT("ec_stasino")) = "M" OrElse NTSCStr(dtrT("ec_stasino")) = "P")) Then

                    ' Here at most one of the two accumulators is nonzero, because both being
                    ' nonzero turned the mode off above. Only the first matching branch writes.
                    If bScontiSuValore Then
                        If dValSconto > 0 Then
                            'esporto il valore dello sconto totale
                            dValSconto = ArrDbl(dValSconto, 2)
                            ' Percentages get two decimals and a dot in any culture: 12.5 gives
                            ' DISC,%12.50; and -12.5 gives MAGG,%12.50;.
                            w1.WriteLine("DISC,%" & dValSconto.ToString("0.00").Replace(",", ".") & ";")
                        ElseIf dValSconto < 0 Then
                            w1.WriteLine("MAGG,%" & (-dValSconto).ToString("0.00").Replace(",", ".") & ";")
                        ElseIf dValMaggiorazione > 0 Then
                            ' Value lines carry cents as an integer: 1.50 gives COUP,V150; and
                            ' -1.50 gives ADDI,V150;.
                            w1.WriteLine("COUP,V" & NTSCStr(ArrDbl(dValMaggiorazione * 100, 0)) & ";")
                        ElseIf dValMaggiorazione < 0 Then
                            w1.WriteLine("ADDI,V" & NTSCStr(ArrDbl(-dValMaggiorazione * 100, 0)) & ";")
                        Else
                            'nessun sconto risultante. terminata gestione
                        End If
                    Else

                        ' Net row value: price times the quantity the item line printed (the packs
                        ' for a price per pack, ec_umprz "S"), reduced by each row percentage in
                        ' turn, minus ec_scontv, rounded, then scaled by
                        ' dMoltiplicatoreScontiTestata. For example, price 10, quantity 2,
                        ' ec_scont1 10, multiplier 1 gives 18.00. Unlike the gift values below,
                        ' this one is not divided by ec_perqta.
                        Dim strColQta As String = If(NTSCStr(dtrT("ec_umprz")) = "S", "ec_colli", "ec_quant")
                        dScontoVAL = ArrDbl(ArrDbl(NTSCDec(dtrT("ec_preziva")) * NTSCDec(dtrT(strColQta)) _
                            * (100 - NTSCDec(dtrT("ec_scont1"))) / 100 * (100 - NTSCDec(dtrT("ec_scont2"))) / 100 _
                            * (100 - NTSCDec(dtrT("ec_scont3"))) / 100 * (100 - NTSCDec(dtrT("ec_scont4"))) / 100 _
                            * (100 - NTSCDec(dtrT("ec_scont5"))) / 100 * (100 - NTSCDec(dtrT("ec_scont6"))) / 100 _
                            * (100 - NTSCDec(dtrT("ec_scontp"))) / 100 - NTSCDec(dtrT("ec_scontv")), 2) * dMoltiplicatoreScontiTestata, 2)
                        ' The start value uses the same quantity column with no discounts, so the
                        ' difference is the discount amount. Price 10, quantity 2 and ec_scont1 10
                        ' give 20.00 - 18.00 = 2.00, written as COUP,V200.
                        Dim dPrezzoIniziale As Decimal = ArrDbl(NTSCDec(dtrT("ec_preziva")) * NTSCDec(dtrT(strColQta)), 2)
                        Dim dScontoDeterminato As Decimal = ArrDbl(dPrezzoIniziale - dScontoVAL, 2)
                        Dim sPerc As String
                        Dim nSconti As Integer
                        Dim sDescSconto As String
                        Dim sDescMagg As String

                        ' Each positive percentage, and a nonzero ec_scontv of either sign, adds
                        ' to nSconti. Since the last hit wins, sPerc ends up from ec_scont1 first,
                        ' then ec_scont2 to ec_scont6, ec_scontp, ec_scontv and the header fields.
                        ' It is used only when nSconti is 1, where it is that single discount; the
                        ' ec_scontv text has no percent sign.
                        sPerc = "" : nSconti = 0
                        If NTSCDec(dttEt.Rows(0).Item("et_scont2")) > 0 Then sPerc = " " & Math.Abs(NTSCDec(dttEt.Rows(0).Item("et_scont2"))) & "%" : nSconti += 1
                        If NTSCDec(dttEt.Rows(0).Item("et_scont1")) > 0 Then sPerc = " " & Math.Abs(NTSCDec(dttEt.Rows(0).Item("et_scont1"))) & "%" : nSconti += 1
                        If NTSCDec(dttEt.Rows(0).Item("et_scopag")) > 0 Then sPerc = " " & Math.Abs(NTSCDec(dttEt.Rows(0).Item("et_scopag"))) & "%" : nSconti += 1
                        If Not NTSCDec(dtrT("ec_scontv")) = 0 Then sPerc = " " & Math.Abs(NTSCDec(dtrT("ec_scontv"))) : nSconti += 1
                        If NTSCDec(dtrT("ec_scontp")) > 0 Then sPerc = " " & Math.Abs(NTSCDec(dtrT("ec_scontp"))) & "%" : nSconti += 1
                        If NTSCDec(dtrT("ec_scont6")) > 0 Then sPerc = " " & Math.Abs(NTSCDec(dtrT("ec_scont6"))) & "%" : nSconti += 1
                        If NTSCDec(dtrT("ec_scont5")) > 0 Then sPerc = " " & Math.Abs(NTSCDec(dtrT("ec_scont5"))) & "%" : nSconti += 1
                        If NTSCDec(dtrT("ec_scont4")) > 0 Then sPerc = " " & Math.Abs(NTSCDec(dtrT("ec_scont4"))) & "%" : nSconti += 1
                        If NTSCDec(dtrT("ec_scont3")) > 0 Then sPerc = " " & Math.Abs(NTSCDec(dtrT("ec_scont3"))) & "%" : nSconti += 1
                        If NTSCDec(dtrT("ec_scont2")) > 0 Then sPerc = " " & Math.Abs(NTSCDec(dtrT("ec_scont2"))) & "%" : nSconti += 1
                        If NTSCDec(dtrT("ec_scont1")) > 0 Then sPerc = " " & Math.Abs(NTSCDec(dtrT("ec_scont1"))) & "%" : nSconti += 1

                        'Sconto
                        If dScontoDeterminato > 0 Then
                            If nSconti = 1 Then
                                ' A single discount adds its number to the label, with ",00"
                                ' removed and a decimal comma turned into a dot. With several
                                ' discounts the plural label stands alone.
                                sDescSconto = oApp.Tr(Me, 130154200213717618, "Sconto") & sPerc.Replace(",00", "").Replace(",", ".")
                            Else
                                sDescSconto = oApp.Tr(Me, 130154200213717617, "Sconti")
                            End If
                            ' PadRight followed by Substring makes the label exactly
                            ' nMaxCharDesArt characters long, padding short text with spaces and
                            ' cutting long text.
                            sDescSconto = sDescSconto.PadRight(nMaxCharDesArt).Substring(0, nMaxCharDesArt)
                            w1.WriteLine("COUP,V" & ArrDbl(dScontoDeterminato * 100, 0) & ",:" & sDescSconto & ";")
                            'Maggiorazione
                        ElseIf dScontoDeterminato < 0 Then
                            ' A negative difference means the net value exceeds the undiscounted
                            ' value. It is written as an ADDI line in cents with the sign removed,
                            ' and the percentage is appended only for a single discount.
                            sDescMagg = oApp.Tr(Me, 130154200213717620, "Magg.")
                            If nSconti = 1 Then sDescMagg = sDescMagg & sPerc.Replace(",00", "").Replace(",", ".")
                            sDescMagg = sDescMagg.PadRight(nMaxCharDesArt).Substring(0, nMaxCharDesArt)
                            w1.WriteLine("ADDI,V" & ArrDbl(-dScontoDeterminato * 100, 0) & ",:" & sDescMagg & ";")
                        End If

                    End If
                End If
            End If

            Dim dRecScontoValore As Decimal = 0
            Dim sDescr As String = ""
            ' This branch runs when ec_acnum is nonzero, or when xxo_gift is not "N" and
            ' bVenditaGiftCardSarema is off. Otherwise ec_stasino selects one of the gift variants
            ' below.
            If Not (NTSCInt(dtrT.Item("ec_acnum")) = 0 AndAlso _
                (NTSCStr(dtrT.Item("xxo_gift")) = "N" OrElse bVenditaGiftCardSarema)) Then

                ' ec_perqta is the divisor, so a row with ec_perqta zero raises a
                ' DivideByZeroException here, which the handler below catches. Math.Abs drops the
                ' sign, so the sign of the value never reaches the file.
                dScontoVAL = Math.Abs(ArrDbl(ArrDbl(NTSCDec(dtrT("ec_preziva")) * NTSCDec(dtrT("ec_quant")) / NTSCDec(dtrT("ec_perqta")) _
                    * (100 - NTSCDec(dtrT("ec_scont1"))) / 100 * (100 - NTSCDec(dtrT("ec_scont2"))) / 100 _
                    * (100 - NTSCDec(dtrT("ec_scont3"))) / 100 * (100 - NTSCDec(dtrT("ec_scont4"))) / 100 _
                    * (100 - NTSCDec(dtrT("ec_scont5"))) / 100 * (100 - NTSCDec(dtrT("ec_scont6"))) / 100 _
                    * (100 - NTSCDec(dtrT("ec_scontp"))) / 100 - NTSCDec(dtrT("ec_scontv")), 2) * dMoltiplicatoreScontiTestata, 2))
                dRecScontoValore = Math.Abs(dScontoVAL)
                ' The row's own description labels this line. It becomes a COST line unless
                ' ec_stasino is one of the gift codes.
                sDescr = NTSCStr(dtrT.Item("ec_descr"))

            Else
                Dim sStasino As String
                sStasino = NTSCStr(dtrT("ec_stasino"))
                ' The gift variants differ only in price column and label: X and P use ec_preziva,
                ' O and M use ec_prezzo. For example, price 5, quantity 3, ec_perqta 1, no
                ' discounts and multiplier 1 give 15.00, later written as COUP,V1500.
                If sStasino = "X" Then

                    dScontoVAL = ArrDbl(ArrDbl(NTSCDec(dtrT("ec_preziva")) * NTSCDec(dtrT("ec_quant")) / NTSCDec(dtrT("ec_perqta")) _
                        * (100 - NTSCDec(dtrT("ec_scont1"))) / 100 * (100 - NTSCDec(dtrT("ec_scont2"))) / 100 _
                        * (100 - NTSCDec(dtrT("ec_scont3"))) / 100 * (100 - NTSCDec(dtrT("ec_scont4"))) / 100 _
                        * (100 - NTSCDec(dtrT("ec_scont5"))) / 100 * (100 - NTSCDec(dtrT("ec_scont6"))) / 100 _
                        * (100 - NTSCDec(dtrT("ec_scontp"))) / 100 - NTSCDec(dtrT("ec_scontv")), 2) * dMoltiplicatoreScontiTestata, 2)
                    dRecScontoValore = dScontoVAL
                    If bModGPE Then
                        ' Under bModGPE, the label comes from the first promotion whose tb_codrepr
                        ' matches one of the six ec_codrepr*out codes and whose tb_tipopr is M, N,
                        ' F or A. With no match, the generic gift text is used.
                        Dim dtrPromo() As DataRow = dttPromo.Select("tb_codrepr IN (" & NTSCInt(dtrT("ec_codrepr1out")) & ", " & NTSCInt(dtrT("ec_codrepr2out")) & ", " & NTSCInt(dtrT("ec_codrepr3out")) & ", " & NTSCInt(dtrT("ec_codrepr4out")) & ", " & NTSCInt(dtrT("ec_codrepr5out")) & ", " & NTSCInt(dtrT("ec_codrepr6out")) & ") AND tb_tipopr IN ('M', 'N', 'F', 'A')")
                        If dtrPromo.Length = 0 Then
                            sDescr = "  " & oApp.Tr(Me, 129711983975883716, "Omaggio")
                        Else
                            sDescr = "  " & NTSCStr(dtrPromo(0).Item("tb_desrepr"))
                        End If
                    Else
                        sDescr = "  " & oApp.Tr(Me, 129750642335937500, "Omaggio")
                    End If

                ElseIf sStasino = "O" OrElse sStasino = "M" Then
                    dScontoVAL = ArrDbl(ArrDbl(NTSCDec(dtrT("ec_prezzo")) * NTSCDec(dtrT("ec_quant")) / NTSCDec(dtrT("ec_perqta")) _
                        * (100 - NTSCDec(dtrT("ec_scont1"))) / 100 * (100 - NTSCDec(dtrT("ec_scont2"))) / 100 _
                        * (100 - NTSCDec(dtrT("ec_scont3"))) / 100 * (100 - NTSCDec(dtrT("ec_scont4"))) / 100 _
                        * (100 - NTSCDec(dtrT("ec_scont5"))) / 100 * (100 - NTSCDec(dtrT("ec_scont6"))) / 100 _
                        * (100 - NTSCDec(dtrT("ec_scontp"))) / 100 - NTSCDec(dtrT("ec_scontv")), 2) * dMoltiplicatoreScontiTestata, 2)
                    dRecScontoValore = dScontoVAL
                    sDescr = "  " & oApp.Tr(Me, 129711985659913756, "Omaggio")

                ElseIf sStasino = "P" Then

                    dScontoVAL = ArrDbl(ArrDbl(NTSCDec(dtrT("ec_preziva")) * NTSCDec(dtrT("ec_quant")) / NTSCDec(dtrT("ec_perqta")) _
                        * (100 - NTSCDec(dtrT("ec_scont1"))) / 100 * (100 - NTSCDec(dtrT("ec_scont2"))) / 100 _
                        * (100 - NTSCDec(dtrT("ec_scont3"))) / 100 * (100 - NTSCDec(dtrT("ec_scont4"))) / 100 _
                        * (100 - NTSCDec(dtrT("ec_scont5"))) / 100 * (100 - NTSCDec(dtrT("ec_scont6"))) / 100 _
                        * (100 - NTSCDec(dtrT("ec_scontp"))) / 100 - NTSCDec(dtrT("ec_scontv")), 2) * dMoltiplicatoreScontiTestata, 2)
                    dRecScontoValore = dScontoVAL
                    sDescr = "  " & oApp.Tr(Me, 129711985669755490, "Omaggio")

                End If
            End If

            ' A zero amount writes nothing. That covers any ec_stasino outside X, O, M and P on
            ' the gift side, where dRecScontoValore stays at its initial zero.
            If dRecScontoValore <> 0 Then

                Dim sMatriceRegistratore As String = NTSCStr(dtrT.Item("ec_stasino")).ToUpper
                Dim sRiga As String
                ' Gift statuses produce a COUP line and every other row a COST line. ToUpper makes
                ' the test accept lower-case codes as well.
                If sMatriceRegistratore = "X" OrElse sMatriceRegistratore = "M" OrElse sMatriceRegistratore = "O" OrElse sMatriceRegistratore = "P" Then
                    sRiga = "COUP,V"
                Else
                    sRiga = "COST,V"
                End If

                ' The amount is written in unsigned cents, so 15.00 gives V1500, followed by the
                ' label after ",:".
                sRiga = sRiga & Math.Abs(ArrDbl(dRecScontoValore * 100, 0)) & ",:"
                'replace dei caratteri che non possono essere inviati al driver
                sDescr = sDescr.Replace("'", " ").Replace(",", " ").Replace(Chr(34), " ").Replace(":", " ").Replace("€", "e")
                ' The label is fixed at nMaxCharDesArt characters, as in the discount lines, and
                ' the line is closed with a semicolon.
                sRiga = sRiga & sDescr.PadRight(nMaxCharDesArt).Substring(0, nMaxCharDesArt) & ";"

                w1.WriteLine(sRiga)

            End If

            ' Set only on this path, so skipped, rejected and failed rows leave
            ' bRigaAggiuntaSarema as it was.
            bRigaAggiuntaSarema = True
            GeneraFileSarema_CreaFile = True
        Catch ex As Exception
            ' GestErrorCallThrow decides whether the formatted error is thrown to the caller or
            ' raised as a remote event. In the second case the function falls through with its
            ' default value, False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

End Class
