Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Data.Common
Imports SytaVan.CLN__STD

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    '-----------------

    '///////////////////////////////////////////////////////// <SUMMARY>
    '/// <FUNCTION NAME="CLEREGSRE.MessaggiTesserePrepagate"> 
    '/// <SUMMARY>Tesere prepagate (vedere se pagamento corrente č di tipo tessera, controllare che negozio č abilitato ad utilizzare tessere propagate, controllare disponibilit, dare messaggi operativi per informare utente relativamente alla disponibilit)</SUMMARY>
    '/// </FUNCTION
    '/// --------------------------------------------------------------------------------
    '/// <VERSION>
    '/// Creata:     [30/09/2010]
    '/// Modificata: [30/09/2010]
    '/// </VERSION
    Public Overridable Function MessaggiTesserePrepagate(ByVal dttPaga As DataTable, ByVal bPaga1 As Boolean) As Boolean

        '--------------------------------
        ' Variabili locali
        '--------------------------------
        Try

            ' Se non č di tipo tessera esce
            If NTSCStr(dttPaga.Rows(0).Item("tb_tipincecr")) <> "T" Then
                ' Only payments with tb_tipincecr equal to T go through the card checks. This
                ' needs dttPaga to have at least one row.
                MessaggiTesserePrepagate = True
                Exit Function
            End If

            ' Non posso indicare 2 pagamenti di tipo tessera quindi:
            ' Se ho giŕ indicato un pagamento di tipo tessera e non č nulla giŕ in dttPaga1 e dttPaga2 allora esco e do un messaggio bloccante 

            If (bPaga1 = False AndAlso _
                (Not dttPaga1 Is Nothing) AndAlso _
                dttPaga1.Rows.Count > 0 AndAlso _
                NTSCStr(dttPaga1.Rows(0).Item("tb_tipincecr")) = "T") OrElse _
                (bPaga1 AndAlso _
                (Not dttPaga2 Is Nothing) AndAlso _
                dttPaga2.Rows.Count > 0 AndAlso _
                NTSCStr(dttPaga2.Rows(0).Item("tb_tipincecr")) = "T") _
                    Then
                ' bPaga1 decides which other slot is checked: False checks dttPaga1, True checks
                ' dttPaga2. This is the only path that rejects the payment.
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130271844889602704, "Non è possibile indicare 2 tipi di pagamento di tipo tessera")))
                MessaggiTesserePrepagate = False
                Exit Function
            End If

            ' Se cliente non contiene pi, neanche righe in dttTessera ? Allora stampo un messaggio dicendo che non č possibile gestire il pagamento con tessera poich non č stata fornita una tessera 
            If (dttTessera Is Nothing OrElse dttTessera.Rows.Count = 0) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130271839641451698, "Si è selezionato un tipo pagamento di tipo tessera, ma non è stata indicata una Fidelity Card del cliente." & vbNewLine & "Non sarà possibile indicare l'importo finchè non verrà indicata una Fidelity Card.")))
                ' The payment type is still accepted. The message only warns that no amount can be
                ' entered until a card is given.
                MessaggiTesserePrepagate = True
                Exit Function
            End If

            ' Se la tessera non ha credito residuo
            If NTSCDec(dttTessera.Rows(0).Item("xx_residuo")) <= 0 Then
                ' Zero or negative credit only warns. The function still returns True.
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130271845495831872, "Si è selezionato un tipo pagamento di tipo tessera, ma la Fidelity Card del cliente non ha credito residuo." & vbNewLine & "Non sarà possibile indicare l'importo.")))
            End If

            '-----------------
            MessaggiTesserePrepagate = True
            Exit Function

        Catch ex As Exception

            ' If the error is not rethrown, the function returns False.
            If GestErrorCallThrow() Then
                Throw (New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False)))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function

    '///////////////////////////////////////////////////////// <SUMMARY>
    '/// <FUNCTION NAME="CLEREGSRE.DeterminaNumeroPraticaReso"> 
    '/// <SUMMARY>Determina il numero pratica reso successivo da postare nella tabella resi (pratica relativamente a questa vendita, ma non ancora ricevuta in resoderivanti)</SUMMARY>
    '/// </FUNCTION> 
    '/// --------------------------------------------------------------------------------
    '/// <VERSION>
    '/// Creata:     [16/01/2011]
    '/// Modificata: [16/01/2011]
    Public Overridable Function DeterminaNumeroPraticaReso() As Integer

        '--------------------------------
        ' Variabili locali
        '--------------------------------
        Dim nNumPratica As Integer
        Dim strErr As String
        Try

            ' This needs dttNegozio loaded with at least one row. Only its first row's tb_codstab
            ' is used.
            nNumPratica = oCldGsre.LegNuma(strDittaCorrente, "RP", NTSCStr(dttNegozio.Rows(0).Item("tb_codstab")), Now.Year, True)

            ' When the counter read yields 1, the number comes from
            ' TrovaProgressivoPraticaResoPerPuntoCassa instead. Any other value goes on unchanged.
            If nNumPratica = 1 Then
                nNumPratica = oCldGsre.TrovaProgressivoPraticaResoPerPuntoCassa(strDittaCorrente, NTSCInt(dttNegozio.Rows(0).Item("tb_codstab")))
            End If

            strErr = ""
            ' The counter is keyed by company, "RP", store code and the current calendar year. The
            ' caller receives what AggNuma returns, not necessarily the number read above.
            nNumPratica = oCldGsre.AggNuma(strDittaCorrente, "RP", NTSCStr(dttNegozio.Rows(0).Item("tb_codstab")), Now.Year, nNumPratica, False, False, strErr, Nothing)

            Return nNumPratica

        Catch ex As Exception

            ' If the error is not rethrown, the function returns 0.
            If GestErrorCallThrow() Then
                Throw (New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False)))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function

    '///////////////////////////////////////////////////////// <SUMMARY>
    '/// <FUNCTION NAME="CLEREGSRE.AggiornaPuntiEPremi"> 
    '/// <SUMMARY>Effetua l'aggiornamento dei punteggi interni e sotto passa al client per la ricerca dei premi ritirabili</SUMMARY>
    '/// </FUNCTION> 
    '/// -------------------------------------------------------------------------------- 
    '/// <VERSION>
    '/// Creata:     [09/07/2011]
    '/// Modificata: [09/07/2011]
    Public Overridable Function AggiornaPuntiEPremi(ByVal lTessera As Integer) As Boolean

        '--------------------------------
        ' Variabili locali
        '--------------------------------
        Dim nPunti As Integer
        ' Points are computed and written into dttClie before rewards and promotions are read,
        ' loaded and calculated.
        Try
            ' Aggiornamento punti lato server
            Call TotalePuntiCatalogoCorrente(lTessera, nPunti)

            ' Se non c' carico la colonna xx_punti in dttClie, poi inserisco i punti:
            If Not dttClie.Columns.Contains("xx_punti") Then dttClie.Columns.Add("xx_punti")
            ' The column is added without a type, so it is a String column and the points are
            ' stored as text. This needs dttClie to have a first row.
            dttClie.Rows(0).Item("xx_punti") = nPunti

            ' Leggo i premi ritirabili
            Call PremiRitirabili(lTessera)

            ' Carico le promozioni sul server
            Call CaricaPromozioni()

            ' Calcolo le promozioni sul server
            Call CalcolaPromozioni()

            Return True

        Catch ex As Exception

            ' If the error is not rethrown, the function returns False.
            If GestErrorCallThrow() Then
                Throw (New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False)))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function

    '///////////////////////////////////////////////////////// <SUMMARY>
    '/// <FUNCTION NAME="CLEREGSRE.AggiornaFlagStampato"> 
    '/// <REMARKS> 
    '/// (NotForTranslation)
    '/// </REMARKS>
    '/// </FUNCTION> 
    '/// -------------------------------------------------------------------------------- 
    '/// <VERSION>
    '/// Creata:     [19/09/2011]
    '/// Modificata: [19/09/2011]
    Public Overridable Sub AggiornaFlagStampato()

        '--------------------------------
        ' Variabili locali
        '--------------------------------
        Try

            ' Aggiorno il flag stampato sul documento
            Call oCldGsre.AggiornaFlagStampato(strDittaCorrente, NTSCStr(dttEt.Rows(0).Item("et_tipork")), NTSCInt(dttEt.Rows(0).Item("et_anno")), NTSCStr(dttEt.Rows(0).Item("et_serie")), NTSCInt(dttEt.Rows(0).Item("et_numcom")))

        Catch ex As Exception

            ' This is a Sub, so the caller gets no result: the error is either rethrown or raised
            ' as an event.
            If GestErrorCallThrow() Then
                Throw (New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False)))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Sub

    '///////////////////////////////////////////////////////// <SUMMARY>
    '/// <FUNCTION NAME="CLEREGSRE.TestScontoMax"> 
    '/// <SUMMARY>Test sconto max</SUMMARY>
    '/// </FUNCTION> 
    '/// -------------------------------------------------------------------------------- 
    '/// <VERSION>
    '/// Creata:     [11/07/2012]
    '/// Modificata: [11/07/2012]
    Public Overridable Function TestScontoMax(ByRef dtrRow As DataRow) As Boolean

        Dim dttAppo As New DataTable

        ' Lines with code D, zero quantity, ec_stasino other than S, xxo_reso R or D, or xxo_gift
        ' other than N pass unchecked. The zero-quantity exit also guards the divisions by
        ' ec_quant below.
        Try
            Dim strColPrzEff As String
            Dim strColVal As String
            Dim dblMaxVal As Decimal

            ' I resi nell'area scontrino non determinano nessuna segnalazione.
            If NTSCStr(dtrRow("ec_codart")) = "D" Then Return True

            ' Nessuno sconto su interventi a quantit zero
            If NTSCDec(dtrRow("ec_quant")) = 0 Then Return True

            ' Solo apparati abilitati allo sconto
            If NTSCStr(dtrRow("ec_stasino")) <> "S" Then Return True

            ' Verifica reso
            If NTSCStr(dtrRow("xxo_reso")) = "R" Or NTSCStr(dtrRow("xxo_reso")) = "D" Then Return True

            ' Verifica Gift
            If NTSCStr(dtrRow("xxo_gift")) <> "N" Then Return True

            'Test SUL PREZZO SCONTATO

            If NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "N" Then
                ' If et_scorpo is N, ec_prezzo is compared with ec_valore. Otherwise ec_preziva is
                ' compared with xxo_valoreiva, so price and value always share the same basis.
                strColPrzEff = "ec_prezzo"
                strColVal = "ec_valore"
            Else
                strColPrzEff = "ec_preziva"
                strColVal = "xxo_valoreiva"
            End If

            Dim dblSconto As Decimal

            ' Test Massimo percentuale di sconto concesso 
            If LeggiPers("RetailScontoMaxPerc", dttAppo) Then

                'Sconto massimo confiurato a 0 significa che non dobbiamo fare test

                If NTSCDec(dttAppo.Rows(0).Item("val")) <> 0.0 Then

                    ' The discounted price must not fall below the price reduced by the configured
                    ' percentage. For example, price 100 and limit 20 give a floor of 80;
                    ' ec_valore 150 for quantity 2 is 75 per unit, which breaches the limit.
                    If ((NTSCDec(dtrRow(strColPrzEff)) * (100 - NTSCDec(dttAppo.Rows(0).Item("val"))) / 100) > _
                    NTSCDec(dtrRow(strColVal)) / NTSCDec(dtrRow("ec_quant")) * NTSCDec(dtrRow("ec_perqta"))) Then

                        ' With bReqAuth set, the breach goes to MsgBoxErrRetail and the row is
                        ' refused only when that returns False. Without it the row is refused
                        ' outright.
                        If bReqAuth Then

                            ' This is the actual discount percentage for the prompt. In the
                            ' example above it is 100 - 150 * 100 / (2 * 100) = 25.
                            dblSconto = 100 - NTSCDec(dtrRow(strColVal)) * NTSCDec(dtrRow("ec_perqta")) * 100 / (NTSCDec(dtrRow("ec_quant")) * NTSCDec(dtrRow(strColPrzEff)))

                            If Not MsgBoxErrRetail("RetailScontoMaxPerc", dblSconto.ToString, oApp.Tr(Me, _
                            129466379865683222, "Sull'articolo |" & NTSCStr(dtrRow("ec_codart")) & "| si sta superando lo sconto massimo consentito. (|" & NTSCDec(dttAppo.Rows(0).Item("val")) & "|%)"), ">=") Then
                                Return False
                            End If

                        Else

                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                            129464669316617897, "Sull'articolo |" & NTSCStr(dtrRow("ec_codart")) & "| si sta superando lo sconto massimo consentito. (|" & NTSCDec(dttAppo.Rows(0).Item("val")) & "|%)")))

                            Return False

                        End If

                    End If

                End If        'PerRetailMaxPercSconto <> 0

            End If        'LeggiPers RetailScontoMaxPerc

            'Test MASSIMO VALORE ASSOLUTO DI SCONTO CONCESSO

            If LeggiPers("RetailScontoMaxVal", dttAppo) Then

                'Sconto massimo confiurato a 0 significa che non dobbiamo fare test

                If NTSCDec(dttAppo.Rows(0).Item("val")) <> 0.0 Then

                    ' This compares list price minus the allowed amount with the unit value times
                    ' ec_perqta. For example, price 100 and limit 15 give a floor of 85; a value
                    ' of 160 for quantity 2 with ec_perqta 1 gives 80, which breaches the limit.
                    If (NTSCDec(dtrRow(strColPrzEff)) - NTSCDec(dttAppo.Rows(0).Item("val"))) > _
                    (NTSCDec(dtrRow(strColVal)) / NTSCDec(dtrRow("ec_quant")) * NTSCDec(dtrRow("ec_perqta"))) Then

                        If bReqAuth Then

                            ' This is the per-unit discount. In the example
                            ' above it is 100 - 160 / 2 = 20, and it is passed on as the value
                            ' being checked.
                            dblMaxVal = NTSCDec(dtrRow(strColPrzEff)) - NTSCDec(dtrRow(strColVal)) / NTSCDec(dtrRow("ec_quant")) * NTSCDec(dtrRow("ec_perqta"))

                            If Not MsgBoxErrRetail("RetailScontoMaxVal", dblMaxVal.ToString, oApp.Tr(Me, _
                            129466388537433859, "Sull'articolo |" & NTSCStr(dtrRow("ec_codart")) & "| si sta superando lo sconto massimo consentito. (|" & NTSCDec(dttAppo.Rows(0).Item("val")) & "|)"), ">=") Then
                                Return False
                            End If

                        Else

                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                            129464674914133391, "Sull'articolo |" & NTSCStr(dtrRow("ec_codart")) & "| si sta superando lo sconto massimo consentito. (|" & NTSCDec(dttAppo.Rows(0).Item("val")) & "|)")))

                            Return False

                        End If

                    End If

                End If        'PerRetailMaxValSconto <> 0

            End If    'LeggiPers RetailScontoMaxVal

            Return True

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw (New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False)))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function

    '///////////////////////////////////////////////////////// <SUMMARY>
    '/// <FUNCTION NAME="CLEREGSRE.TestVariazioneListino"> 
    '/// <SUMMARY>Test Variazione sul prezzo di listino</SUMMARY>
    '/// </FUNCTION> 
    '/// -------------------------------------------------------------------------------- 
    '/// <VERSION>
    '/// Creata:     [11/07/2012]
    '/// Modificata: [11/07/2012]
    Public Overridable Function TestVariazioneListino(ByRef dtrRow As DataRow) As Boolean

        Dim dblPrzListino As Decimal
        Dim dttAppo As New DataTable

        ' The same exits as in TestScontoMax apply, so only discountable sale lines with a
        ' quantity are compared with the list price.
        Try

            Dim strColPrz As String

            ' I resi nell'area scontrino non determinano nessuna segnalazione.
            If NTSCStr(dtrRow("ec_codart")) = "D" Then Return True

            ' Nessuno sconto su interventi a quantit zero
            If NTSCDec(dtrRow("ec_quant")) = 0 Then Return True

            ' Solo apparati abilitati allo sconto
            If NTSCStr(dtrRow("ec_stasino")) <> "S" Then Return True

            ' Verifica reso
            If NTSCStr(dtrRow("xxo_reso")) = "R" Or NTSCStr(dtrRow("xxo_reso")) = "D" Then Return True

            ' Verifica Gift
            If NTSCStr(dtrRow("xxo_gift")) <> "N" Then Return True

            'Colonna prezzo su cui si sta lavorando
            ' SCORPO IVA
            If NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "N" Then
                strColPrz = "ec_prezzo"
                ' COMPRESA IVA
            Else
                strColPrz = "ec_preziva"
            End If

            ' Test varianzione prezzo di lisino
            Call CalcolaPrezzo(dtrRow, NTSCStr(dtrRow("ec_codart")), strVisMemList1, nVisMemNumList, dblPrzListino)

            If LeggiPers("RetailIncMaxListPerc", dttAppo) Then

                ' A zero limit disables the test. A zero list price or row price skips it too,
                ' which keeps the division by dblPrzListino away from zero.
                If NTSCDec(dttAppo.Rows(0).Item("val")) <> 0.0 And _
                dblPrzListino <> 0.0 And _
                NTSCDec(dtrRow(strColPrz)) <> 0 Then

                    ' The price may exceed the list price by at most the configured percentage.
                    ' For example, list 50 and limit 10 give a ceiling of 55; a price of 60
                    ' breaches it.
                    If ((dblPrzListino * (100 + NTSCDec(dttAppo.Rows(0).Item("val"))) / 100) _
                        < NTSCDec(dtrRow(strColPrz))) Then

                        If bReqAuth Then

                            ' With the numbers above this gives 100 * 60 / 50 - 100 = 20. The
                            ' message shows the ceiling rounded to 2 decimals, 55.
                            Dim dblVariazione As Decimal = 100 * NTSCDec(dtrRow(strColPrz)) / dblPrzListino - 100

                            If Not MsgBoxErrRetail("RetailIncMaxListPerc", dblVariazione.ToString, oApp.Tr(Me, _
                            129466397029929359, "Sull'articolo |" & NTSCStr(dtrRow("ec_codart")) & "| si sta superando la variazione massima sul prezzo di listino consetita. (|" & ArrDbl(dblPrzListino + dblPrzListino * NTSCDec(dttAppo.Rows(0).Item("val")) / 100, 2) & "|)"), ">=") Then

                                Return False
                            End If

                        Else

                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                            129466397038049887, "Sull'articolo |" & NTSCStr(dtrRow("ec_codart")) & "| si sta superando la variazione massima sul prezzo di listino consetita. (|" & ArrDbl(dblPrzListino + dblPrzListino * NTSCDec(dttAppo.Rows(0).Item("val")) / 100, 2) & "|)")))

                            Return False

                        End If

                    End If

                End If        'PerRetailIncMaxListPerc <> 0 

            End If    'LeggiPers RetailIncMaxListPerc

            If LeggiPers("RetailDecMaxListPerc", dttAppo) Then

                If NTSCDec(dttAppo.Rows(0).Item("val")) <> 0.0 And _
                dblPrzListino <> 0.0 And _
                NTSCDec(dtrRow(strColPrz)) <> 0 Then

                    ' The price may fall below the list price by at most the configured
                    ' percentage. For example, list 50 and limit 10 give a floor of 45; a price of
                    ' 40 breaches it.
                    If ((dblPrzListino * (100 - NTSCDec(dttAppo.Rows(0).Item("val"))) / 100) _
                        > NTSCDec(dtrRow(strColPrz))) Then

                        If bReqAuth Then

                            ' With the numbers above this gives 100 - 100 * 40 / 50 = 20. The
                            ' message shows the floor, 45.
                            Dim dblVariazione As Decimal = 100 - (100 * NTSCDec(dtrRow(strColPrz)) / dblPrzListino)

                            If Not MsgBoxErrRetail("RetailDecMaxListPerc", dblVariazione.ToString, oApp.Tr(Me, _
                            129466445295765775, "Sull'articolo |" & NTSCStr(dtrRow("ec_codart")) & "| si sta superando la variazione minima sul prezzo di listino consentita. (|" & ArrDbl(dblPrzListino - (dblPrzListino * NTSCDec(dttAppo.Rows(0).Item("val")) / 100), 2) & "|)"), ">=") Then

                                Return False
                            End If

                        Else

                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                            129466397538909115, "Sull'articolo |" & NTSCStr(dtrRow("ec_codart")) & "| si sta superando la variazione minima sul prezzo di listino consentita. (|" & ArrDbl(dblPrzListino - (dblPrzListino * NTSCDec(dttAppo.Rows(0).Item("val")) / 100), 2) & "|)")))

                            Return False

                        End If

                    End If

                End If        'PerRetailDecMaxListPerc <> 0 

            End If    'LeggiPers RetailDecMaxListPerc

            Return True

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw (New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False)))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function

    '------------------------

End Class
