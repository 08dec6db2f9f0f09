' Validates and normalizes an article code typed or scanned into a receipt row's ec_codart column
' before the change is committed. The value is uppercased, checked as a printer command barcode,
' then looked up as an article, barcode, weight/value barcode, load unit or voucher. Gift card
' rules, merging into an identical existing row, substitute-article proposals and module and
' article-flag checks follow. The tables VerificaArticolo fills (dttArti, dttBarcode,
' dttBcPesoVal, dttUdC) are shared state read by every later step. bAccorpaDeleteRow is set True
' on the command and merge paths and reset to False once the gift card checks pass.
Partial Public Class CLEREGSRE
    Inherits CLERECORE

    ''' <summary>
    ''' Returns True to accept the proposed code, which may have been rewritten to the canonical
    ''' ar_codart or to a substitute. Most rejection paths first reset e.ProposedValue to the row's
    ''' current ec_codart, so the column keeps its old value, and then return False.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_codart(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean

        Try

            'metto il codice articolo in maiuscolo, mi serve per le ubicazioni!
            If e.ProposedValue.ToString <> e.ProposedValue.ToString.ToUpper Then
                e.ProposedValue = e.ProposedValue.ToString.ToUpper
            End If
            'Casistica Comande numeriche associate alla stampante
            If VerificaBarcodeComanda(NTSCStr(e.ProposedValue)) Then
                bAccorpaDeleteRow = True 'ho la variabile settata devo accorpare le righe dei prodotti associati alla comanda 
                Return True
            End If


            'Valida articolo
            If Not VerificaArticolo(NTSCStr(e.ProposedValue), dttArti, dttBarcode, dttBcPesoVal, dttUdC) Then
                ' When the article lookup fails, the code is still accepted if ValidaBuono
                ' succeeds and leaves at least one row in dttArti; otherwise a sound and a message
                ' signal the unknown article.
                If Not (ValidaBuono(e.Row, NTSCStr(e.ProposedValue), dttArti) AndAlso dttArti.Rows.Count <> 0) Then
                    Try
                        ' The wav file name comes from the WavArticoloInesistente setting; any
                        ' playback failure is swallowed so the rejection still goes ahead.
                        My.Computer.Audio.Play(oApp.ChildImageDir & "\" & oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "WavArticoloInesistente", "", ".", ""))
                    Catch ex As Exception
                        'NOP
                    End Try
                    ' The message is suppressed when the NoMsgArticoloInesistente setting is true;
                    ' it defaults to "0", so the message is shown.
                    If Not CBool(oCldGsre.GetSettingBus("BSREGSRE", "OPZIONI", ".", "NoMsgArticoloInesistente", "0", ".", "0")) Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129401039820625000, "Articolo inesistente")))
                    End If

                    e.ProposedValue = e.Row!ec_codart
                    ' Clears the article table so no result from the failed lookup is read later.
                    dttArti = New DataTable
                    Return False
                End If
            End If
            '"gestione GIFT CARD" mi manca la dttArti
            If dttArti.Rows.Count > 0 Then
                ' Replaces what was entered (for example a barcode) with the article's own code,
                ' so the row stores ar_codart.
                e.ProposedValue = dttArti.Rows(0)!ar_codart
            Else
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129401043755781250, "Articolo inesistente")))
                e.ProposedValue = e.Row!ec_codart
                Return False
            End If

            ' In gift-card sale mode only articles with ar_flgift = "S" may be entered.
            If bInVenditaGiftCard AndAlso NTSCStr(dttArti.Rows(0)!ar_flgift) <> "S" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129992824078468255, "In questa modalità è possibile vendere solo Gift Card.")))
                e.ProposedValue = e.Row!ec_codart
                Return False
            End If

            If NTSCStr(dttArti.Rows(0)!ar_flgift) = "S" Then


                ' Gift card articles are accepted only when they were read through a barcode row
                ' in dttBarcode.
                If dttBarcode.Rows.Count > 0 Then
                    'se si legge un barcode per la vendita di una gift card, il programma recupera il record della relativa tabella.
                    '     Quando si legge un barcode di Gift Card, si effettuano due controlli sul barcode: uno immediatamente dopo la lettura
                    '     (con questo bisogna specificare che non si vuole controllare il valore della gift card) e uno quando si esce riga(controllo generale che verifica che se non si 
                    '     emetteuna gift card non si possa dare un reso di più di quanto emesso).

                    Dim rsGIFT As New DataTable
                    Dim dGiftRes As Decimal = 0
                    Dim dGiftResIva As Decimal = 0

                    ' Only the barcode is checked here (False skips the value check); the residual
                    ' amounts it yields are then stored on the row.
                    If ValidaGiftCard(NTSCStr(dttBarcode.Rows(0)!bc_code), dGiftRes, dGiftResIva, False) = False Then
                        e.ProposedValue = e.Row!ec_codart
                        Return False
                    End If

                    e.Row!xxo_giftres = dGiftRes
                    e.Row!xxo_giftresiva = dGiftResIva

                    ' Reads the ARTICOGIFT record for the article so its ag_asaldo flag can be
                    ' copied to the row.
                    Call oCldGsre.ValCodiceDb(NTSCStr(e.ProposedValue), strDittaCorrente, "ARTICOGIFT", "S", "", rsGIFT, "", "", "")
                    e.Row!xxo_giftasaldo = rsGIFT.Rows(0)!ag_asaldo
                Else
                    e.ProposedValue = e.Row!ec_codart

                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129992839095745229, "Le Gift Card possono essere vendute solamente leggendo il loro Barcode")))
                    Return False

                End If


            End If
            ' Reached only for accepted codes, so a previous merge or command flag does not carry
            ' over to this row.
            bAccorpaDeleteRow = False

            ' Merging applies only when enabled and the code is not "D". The row must not be a
            ' gift, a return or a defect, must not be entered during promo calculation, must not
            ' come from a type-2 weight/value barcode, and must have no order or command link.
            If bAccorpaRighePerArticolo AndAlso NTSCStr(e.ProposedValue) <> "D" AndAlso NTSCStr(e.Row("xxo_gift")) = "N" AndAlso Not bInCalcoloPromo AndAlso Not bReso AndAlso Not bDifetto AndAlso Not (dttBcPesoVal.Rows.Count > 0 AndAlso NTSCInt(dttBcPesoVal.Rows(0)!tipo) = 2) AndAlso (NTSCInt(e.Row!ec_ornum) = 0 AndAlso NTSCInt(e.Row("xxo_comanda")) = 0) Then
                Dim qta As Decimal = 0
                ' DataTable.Select filter for another active row of the same article with a
                ' different ec_riga, no VVVVV serial marker, no order, lot, command or gift, and
                ' not a return or defect.
                Dim strFind As String = "ec_codart = " & CStrSQL(e.ProposedValue) & " AND ec_stasino = 'S' AND ec_riga <> " & NTSCInt(e.Row("ec_riga")) & _
                        " AND (ec_matric NOT LIKE '%VVVVV%' OR ec_matric IS NULL) AND ec_ornum = 0 AND ISNULL(xxo_reso, ' ') NOT IN ('R', 'D') " & _
                        " AND xxo_gift = 'N' AND xxo_comanda IS NULL AND ec_lotto = 0 "

                ' Appends the price and unit condition, so rows priced differently are not merged.
                strFind &= RitornaFiltroPerPrezzoSuUnmis()

                If dttBarcode.Rows.Count > 0 Then
                    ' A barcode fixes the size, so only a row of the same size can absorb the
                    ' quantity.
                    strFind &= " AND ec_tctaglia = '" & NTSCStr(dttBarcode.Rows(0)!bc_tagl) & "'"
                    If bBarcodeDerogaQta Then
                        qta = NTSCDec(dttBarcode.Rows(0)!bc_quant)
                    Else
                        If bBarcodeConQta Then
                            Dim strUnmis As String = NTSCStr(dttBarcode.Rows(0)!bc_unmis)
                            ' Converts the barcode's quantity into the article's first unit: with
                            ' bc_unmis = ar_unmis2, ar_conver = 12 and bc_quant = 24, qta = 2;
                            ' with bc_unmis = ar_confez2, ar_qtacon2 = 6 and bc_quant = 2, qta =
                            ' 12. If no unit matches, qta stays 0.
                            Select Case strUnmis
                                Case NTSCStr(dttArti.Rows(0)!ar_unmis)
                                    qta = NTSCDec(dttBarcode.Rows(0)!bc_quant)
                                Case NTSCStr(dttArti.Rows(0)!ar_unmis2)
                                    qta = NTSCDec(dttBarcode.Rows(0)!bc_quant) / NTSCDec(dttArti.Rows(0)!ar_conver)
                                Case NTSCStr(dttArti.Rows(0)!ar_confez2)
                                    qta = NTSCDec(dttBarcode.Rows(0)!bc_quant) * NTSCDec(dttArti.Rows(0)!ar_qtacon2)
                            End Select
                        Else
                            Dim strUnmis As String = NTSCStr(dttBarcode.Rows(0)!bc_unmis)
                            ' A barcode without quantity counts one of its own unit: with
                            ' ar_conver = 4 a second-unit barcode adds 0.25.
                            Select Case strUnmis
                                Case NTSCStr(dttArti.Rows(0)!ar_unmis)
                                    qta = 1
                                Case NTSCStr(dttArti.Rows(0)!ar_unmis2)
                                    qta = 1 / NTSCDec(dttArti.Rows(0)!ar_conver)
                                Case NTSCStr(dttArti.Rows(0)!ar_confez2)
                                    qta = NTSCDec(dttArti.Rows(0)!ar_qtacon2)
                            End Select
                        End If
                    End If
                ElseIf dttUdC.Rows.Count > 0 Then
                    ' A load unit supplies both the size and the quantity.
                    strFind &= " AND ec_tctaglia = '" & NTSCStr(dttUdC.Rows(0)!mp_tctaglia) & "'"
                    qta = NTSCDec(dttUdC.Rows(0)!mp_quant)
                ElseIf dttBcPesoVal.Rows.Count > 0 Then
                    ' A weight/value barcode supplies the size and the weight as quantity.
                    strFind &= " AND ec_tctaglia = '" & NTSCStr(dttBcPesoVal.Rows(0)!bc_tagl) & "'"
                    qta = NTSCDec(dttBcPesoVal.Rows(0)!peso)
                Else
                    ' Manual entry adds the row's quantity, or dQtaProposta when the row has none
                    ' yet.
                    If NTSCDec(e.Row!ec_quant) = 0 Then
                        qta = dQtaProposta
                    Else
                        qta = NTSCDec(e.Row!ec_quant)
                    End If
                End If

                Dim rwTest() As DataRow = dttEc.Select(strFind)

                ' Only the first matching row is incremented; this row's code is accepted and
                ' flagged for removal through bAccorpaDeleteRow.
                If rwTest.Length > 0 Then
                    'incrementa per accorpamento
                    rwTest(0)!ec_quant = NTSCDec(rwTest(0)!ec_quant) + qta

                    'non faccio l'update della riga perchè viene magicamente
                    'fatto dal programma
                    bAccorpaDeleteRow = True
                    Return True
                End If
            End If

            If dttArti.Rows.Count > 0 Then
                If dttArti.Rows(0)!ar_sostit.ToString.Trim <> "" Then
                    ' -1 asks the operator, 1 substitutes without asking, and any other value
                    ' keeps the entered article.
                    Select Case nProponiArtSostitutivo
                        Case -1
                            Dim evnt As New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 127791959138593750, "L'articolo |" & e.ProposedValue.ToString & "| è stato sostituito con l'articolo |" & dttArti.Rows(0)!ar_sostit.ToString & "|. Utilizzare l'articolo sostitutivo?"))
                            ThrowRemoteEvent(evnt)
                            If evnt.RetValue = "YES" Then
                                ' The first call, with Nothing, only checks that the substitute
                                ' exists; the second reloads dttArti with it so the remaining
                                ' checks apply to the substitute.
                                If ValidaCodiceArticolo(NTSCStr(dttArti.Rows(0)!ar_sostit), "", Nothing) Then
                                    e.ProposedValue = NTSCStr(dttArti.Rows(0)!ar_sostit)
                                    ValidaCodiceArticolo(NTSCStr(dttArti.Rows(0)!ar_sostit), "", dttArti)
                                Else
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129634264198332514, "Codice Articolo sostitutivo non presente in archivio. Verrà mantenuto l'articolo inserito manualmente")))
                                End If
                            End If

                        Case 1
                            ' Same two-step check and reload as in the prompted case.
                            If ValidaCodiceArticolo(NTSCStr(dttArti.Rows(0)!ar_sostit), "", Nothing) Then
                                e.ProposedValue = NTSCStr(dttArti.Rows(0)!ar_sostit)
                                ValidaCodiceArticolo(NTSCStr(dttArti.Rows(0)!ar_sostit), "", dttArti)
                            Else
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127826744434687500, "Codice Articolo sostitutivo non presente in archivio. Verrà mantenuto l'articolo inserito manualmente")))
                            End If
                    End Select
                End If
            End If

            If dttArti.Rows(0)!ar_blocco.ToString = "S" Then
                ' MsgBoxErrRetail, driven by the RetailBloccoArticolo setting, decides whether a
                ' blocked article may still be moved.
                If Not MsgBoxErrRetail("RetailBloccoArticolo", "-1", oApp.Tr(Me, 129404254290721364, "Impossibile movimentare articoli bloccati ") & "(" & NTSCStr(e.ProposedValue) & ")", "=") Then
                    e.ProposedValue = e.Row!ec_codart
                    Return False
                End If
            End If

            'Deve passare solo articoli Reali, lavorati e manifatti
            If dttArti.Rows(0)!ar_tipoopz.ToString <> " " And dttArti.Rows(0)!ar_tipoopz.ToString <> "O" Then
                e.ProposedValue = e.Row!ec_codart
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222093125000, "Impossibile movimentare articoli non reali")))
                Return False
            End If
            ' Outside gift sale mode, a gift article needs the stock causal from
            ' RetailDefGiftCaum; it must be greater than 0 and is written into ec_causale.
            If Not bInVenditaGiftCard AndAlso NTSCStr(dttArti.Rows(0)!ar_flgift) <> "N" Then
                'inserimento del legame con la causale di magazzino.
                Dim rsCauMag As New DataTable
                LeggiPers("RetailDefGiftCaum", rsCauMag)

                If rsCauMag.Rows.Count > 0 Then
                    If NTSCInt(rsCauMag.Rows(0)!val) > 0 Then
                        e.Row!ec_causale = rsCauMag.Rows(0)!val
                    Else
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130076444599610440, "Non si possono utilizzare Gift Card finchè non si configura la causale di magazzino per le Gift Card nella Personalizzazione GPV")))
                        e.ProposedValue = e.Row!ec_codart
                        Return False
                    End If
                Else
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129996893490846773, "Non si possono utilizzare Gift Card finchè non si configura la causale di magazzino per le Gift Card nella Personalizzazione GPV")))
                    e.ProposedValue = e.Row!ec_codart
                    Return False
                End If

            End If

            ' Articles with a size table (ar_codtagl not 0) need the TCO module.
            If Not bModTCO And NTSCInt(dttArti.Rows(0)!ar_codtagl) <> 0 Then
                'effettuo il controllo solo se il modulo non è attivo!
                e.ProposedValue = e.Row!ec_codart
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128878158722556000, "Impossibile movimentare articoli gestititi a Taglie e colori senza aver attivato prima l'apposito modulo")))
                Return False
            End If

            ' Without the LEX module, phased articles are rejected, and dynamic-location articles
            ' are rejected unless GestUbicSenzaLext in BSVEBOLL is set.
            If Not bModLEX Then
                'effettuo il controllo solo se il modulo non è attivo!
                If NTSCStr(dttArti.Rows(0)!ar_gesfasi) <> "N" Then
                    e.ProposedValue = e.Row!ec_codart
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128878159793006000, "Impossibile movimentare articoli gestiti a fasi senza aver attivato il modulo 'Logistica estesa'")))
                    Return False
                End If
                If NTSCStr(dttArti.Rows(0)!ar_gesubic) <> "N" Then
                    Dim bGestUbicSenzaLex As Boolean = CBool(oCldGsre.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "GestUbicSenzaLext", "0", " ", "0"))
                    If Not bGestUbicSenzaLex Then
                        e.ProposedValue = e.Row!ec_codart
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128878161085136000, "Impossibile movimentare articoli gestiti ad ubicazioni dinamiche senza aver attivato il modulo 'Logistica estesa'")))
                        Return False
                    End If
                End If
            End If

            ' With bModExtMGE active, lot- and serial-managed articles are rejected.
            If bModExtMGE Then
                'effettuo il controllo solo se il modulo è attivo!
                If NTSCStr(dttArti.Rows(0)!ar_geslotti) <> "N" Then
                    e.ProposedValue = e.Row!ec_codart
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128878161065480000, "Impossibile movimentare articoli gestiti a lotti con la versione 'Easy'")))
                    Return False
                End If
                If NTSCStr(dttArti.Rows(0)!ar_gestmatr) <> "N" Then
                    e.ProposedValue = e.Row!ec_codart
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128878161076400000, "Impossibile movimentare articoli gestiti a matricole con la versione 'Easy'")))
                    Return False
                End If
            End If

            'OK RETURN TRUE
            Return True

        Catch ex As Exception

            ' Either rethrows as NTSException or reports the error as an event; in the second case
            ' the function ends without a Return and yields False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Function

End Class
