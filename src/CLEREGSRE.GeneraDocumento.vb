' Turns the retail sale held in this object's header, body and shared tables into a saved document
' or order by driving one of two helper objects: oCleBoll for type codes A, B, C, Z, N, F and S,
' and oCleGsor for R and Q. It either reopens the existing document or creates a new one numbered
' through LegNuma and AggNuma. It then configures the helper, fills its header through
' GeneraDocumento_CompletaTestata and its body row by row through
' GeneraDocumento_AggiungiRigaCorpo, and saves. After the save it handles gift cards, prepaid
' cards, linked quotes, numbering, the comanda, points and recent TCO settings, returning False at
' the first step that fails.
Imports System.Data.Common

Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Imports SytaVan.CLDClientServer
Imports SytaVan.CLE__APP
Imports SytaVan.CLDBusinessLogic
Imports SytaVan.VENUTI
Partial Public Class CLEREGSRE
    Inherits CLERECORE

#Region " Dichiarazioni "

#End Region
#Region " Metodi"

    ''' <summary>
    ''' bEsiste chooses between reopening the document already identified by et_tipork, et_anno,
    ''' et_serie and et_numcom and creating a new one. The result is True on success and False when
    ''' any step fails or an exception is reported as a remote event.
    ''' </summary>
    Public Overridable Function GeneraDocumento(ByVal bEsiste As Boolean) As Boolean
        Dim dsDoc As New DataSet


        Dim dttETDoc As New DataTable
        Dim dttECDoc As New DataTable
        Dim dttMOVMATR As New DataTable
        Dim dttECTC As New DataTable
        Dim bSoloIva As Boolean
        Dim decRestoIva As Decimal
        Dim bRes As Boolean
        Dim i As Integer
        Dim n As Integer
        Dim intNuma As Integer
        Dim strError As String = ""
        Dim rwDaAnnullare() As DataRow
        Try
            ' When either block flag is set, nothing is generated but True is returned, so the
            ' caller carries on as if the save had worked.
            If Me.bBloccoDocumentoInChiusura Or Me.bNoAperturaCassa Then
                GeneraDocumento = True
                Exit Function
            End If

            ' TestPreGenera acts as a gate; nothing has been opened or written before it, so a
            ' False here leaves no partial work.
            If TestPreGenera() = False Then
                Return False
            End If
            ' The three-column table collects year, series and number of linked quotes found while
            ' the body rows are added; AggPreventivo uses it after the save.
            Dim dttPreventivo As New DataTable
            dttPreventivo.Columns.Add("anno")
            dttPreventivo.Columns.Add("serie")
            dttPreventivo.Columns.Add("num")
            ' Reopening goes through ApriDoc or ApriOrdine with the stored key, so the document
            ' must already exist; a type code matching neither Case leaves the work tables empty
            ' and the row check further down returns False.
            If bEsiste Then
                'Chiamo la ApriDoc con il tipodoc del documento originale, in questo caso devo esistere
                Select Case NTSCStr(Me.dttEt.Rows(0).Item("et_tipork"))
                    Case "A", "B", "C", "Z", "N", "F", "S"
                        Call Me.InitExtBoll()

                        If Me.oCleBoll.ApriDoc(strDittaCorrente, False, NTSCStr(Me.dttEt.Rows(0).Item("et_tipork")), NTSCInt(Me.dttEt.Rows(0).Item("et_anno")), NTSCStr(Me.dttEt.Rows(0).Item("et_serie")), NTSCInt(Me.dttEt.Rows(0).Item("et_numcom")), dsDoc) = False Then
                            Return False
                        End If

                        ' Any existing Accconf rows on the reopened document are cancelled before
                        ' the helper state is reset and the silent-duplicate flags are raised, so
                        ' the save rewrites the document without interactive checks.
                        AnnullaAccconf(Me.oCleBoll.dttAccconf)
                        Call Me.oCleBoll.ResetVar()
                        Me.oCleBoll.bHasChangesET = True
                        Me.oCleBoll.bDocDaRetail = True
                        Me.oCleBoll.bInCreaDocDaGnor = True
                        Me.oCleBoll.bInDuplicadoc = True
                        Me.oCleBoll.bInApriDocSilent = True
                        Me.oCleBoll.bSaltaAfterInsert = True
                        Me.oCleBoll.bAccontiVerificati = True
                        Me.oCleBoll.strContrFidoInsolinInsDoc = "N"
                        Me.oCleBoll.bConsentiCreazDocumCliFornBloccoFisso = True
                        Me.oCleBoll.bDisabilitaDecodificaBarcode = True

                        ' DataTable is a reference type, so these variables point at the helper's
                        ' own tables and every later write through them changes the data the
                        ' helper will save.
                        dttETDoc = Me.oCleBoll.dttET
                        dttECDoc = Me.oCleBoll.dttEC
                        dttMOVMATR = Me.oCleBoll.dttMOVMATR
                        dttECTC = Me.oCleBoll.dttECTC
                        ' bSoloIva is True only on the oCleBoll path; it later drives the VAT
                        ' copy, the ETC contract copy and the matricola clearing.
                        bSoloIva = True
                    Case "R", "Q"
                        Call Me.InitExtGsor()
                        If Me.oCleGsor.ApriOrdine(strDittaCorrente, False, NTSCStr(Me.dttEt.Rows(0).Item("et_tipork")), NTSCInt(Me.dttEt.Rows(0).Item("et_anno")), NTSCStr(Me.dttEt.Rows(0).Item("et_serie")), NTSCInt(Me.dttEt.Rows(0).Item("et_numcom")), dsDoc) = False Then
                            Return False
                        End If

                        AnnullaAccconf(Me.oCleGsor.dttAccconf)
                        Call Me.oCleGsor.ResetVar()
                        Me.oCleGsor.bHasChangesET = True

                        Me.oCleGsor.bInCreaDocDaGnor = True
                        Me.oCleGsor.bDocDaRetail = True
                        Me.oCleGsor.bInDuplicadoc = True
                        Me.oCleGsor.bInApriDocSilent = True
                        Me.oCleGsor.bSaltaAfterInsert = True
                        Me.oCleGsor.strContrFidoInsolinInsOrd = "N"
                        Me.oCleGsor.bConsentiCreazOrdiniCliFornBloccoFisso = True
                        Me.oCleGsor.bDisabilitaDecodificaBarcode = True

                        dttETDoc = Me.oCleGsor.dttET
                        dttECDoc = Me.oCleGsor.dttEC
                        dttMOVMATR = Me.oCleGsor.dttMOVMATR
                        dttECTC = Me.oCleGsor.dttECTC
                        bSoloIva = False
                End Select
                ' The reopened body is emptied so it is rebuilt entirely from the retail rows in
                ' dttEc; matricola rows are dropped only for the oCleBoll path, and ECTC rows only
                ' when bModTCO is set.
                dttECDoc.Clear()

                If bSoloIva Then
                    dttMOVMATR.Clear()
                End If
                If Me.bModTCO Then
                    dttECTC.Clear()
                End If
            Else

                'Chiamo la NuovoDocumento perchè il documento è nuovo
                Select Case NTSCStr(Me.dttEt.Rows(0).Item("et_tipork"))
                    Case "A", "B", "C", "Z", "N", "F", "S"
                        Call Me.InitExtBoll()

                        ' Opening with True and the placeholder key "B", 0, " ", 0 only prepares
                        ' empty helper tables; the real type, year, series and number are set by
                        ' NuovoDocumento below.
                        Me.oCleBoll.ApriDoc(strDittaCorrente, True, "B", 0, " ", 0, dsDoc)
                        Call Me.oCleBoll.ResetVar()

                        ' LegNuma yields the number for type, series and year; 0 means no
                        ' numbering has been set up, so creation stops with a message.
                        intNuma = LegNuma(NTSCStr(Me.dttEt.Rows(0).Item("et_tipork")), NTSCStr(Me.dttEt.Rows(0).Item("et_serie")), NTSCInt(Me.dttEt.Rows(0).Item("et_anno")))
                        If intNuma = 0 Then
                            Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129413126590826599, "Prima di creare un nuovo documento è necessario attivare la numerazione del documento")))
                            Return False
                        End If
                        Me.oCleBoll.bDisabilitaCheckAnnoData = True
                        Me.oCleBoll.bDocDaRetail = True
                        If Me.oCleBoll.NuovoDocumento(strDittaCorrente, NTSCStr(Me.dttEt.Rows(0).Item("et_tipork")), NTSCInt(Me.dttEt.Rows(0).Item("et_anno")), NTSCStr(Me.dttEt.Rows(0).Item("et_serie")), intNuma) = False Then
                            Return False
                        End If

                        AnnullaAccconf(Me.oCleBoll.dttAccconf)
                        Me.oCleBoll.bSaltaAfterInsert = True
                        Me.oCleBoll.bDocDaRetail = True
                        Me.oCleBoll.bAccontiVerificati = True
                        Me.oCleBoll.strContrFidoInsolinInsDoc = "N"
                        Me.oCleBoll.bConsentiCreazDocumCliFornBloccoFisso = True
                        Me.oCleBoll.bDisabilitaDecodificaBarcode = True

                        dttETDoc = Me.oCleBoll.dttET
                        dttECDoc = Me.oCleBoll.dttEC
                        dttMOVMATR = Me.oCleBoll.dttMOVMATR
                        dttECTC = Me.oCleBoll.dttECTC
                        bSoloIva = True
                    Case "R", "Q"
                        Call Me.InitExtGsor()
                        ' Same preparation as the document path, using the order helper.
                        Me.oCleGsor.ApriOrdine(strDittaCorrente, True, "B", 0, " ", 0, dsDoc)
                        Call Me.oCleGsor.ResetVar()

                        intNuma = LegNuma(NTSCStr(Me.dttEt.Rows(0).Item("et_tipork")), NTSCStr(Me.dttEt.Rows(0).Item("et_serie")), NTSCInt(Me.dttEt.Rows(0).Item("et_anno")))
                        ' On the order path AggNuma is called right after LegNuma and its result
                        ' replaces the number; a non-empty strError is raised as a remote event,
                        ' but creation continues with the returned number.
                        intNuma = AggNuma(NTSCStr(Me.dttEt.Rows(0).Item("et_tipork")), NTSCStr(Me.dttEt.Rows(0).Item("et_serie")), NTSCInt(Me.dttEt.Rows(0).Item("et_anno")), intNuma, strError)
                        If strError <> "" Then
                            ThrowRemoteEvent(New NTSEventArgs("", strError))
                        End If
                        Me.oCleGsor.bDocDaRetail = True
                        Me.oCleGsor.bDisabilitaCheckAnnoData = True
                        Me.oCleGsor.bDocDaRetail = True
                        If Me.oCleGsor.NuovoOrdine(strDittaCorrente, NTSCStr(Me.dttEt.Rows(0).Item("et_tipork")), NTSCInt(Me.dttEt.Rows(0).Item("et_anno")), NTSCStr(Me.dttEt.Rows(0).Item("et_serie")), intNuma) = False Then
                            Return False
                        End If

                        AnnullaAccconf(Me.oCleGsor.dttAccconf)
                        Me.oCleGsor.bSaltaAfterInsert = True
                        Me.oCleGsor.bDocDaRetail = True
                        Me.oCleGsor.strContrFidoInsolinInsOrd = "N"
                        Me.oCleGsor.bConsentiCreazOrdiniCliFornBloccoFisso = True
                        Me.oCleGsor.bDisabilitaDecodificaBarcode = True

                        dttETDoc = Me.oCleGsor.dttET
                        dttECDoc = Me.oCleGsor.dttEC
                        dttMOVMATR = Me.oCleGsor.dttMOVMATR
                        dttECTC = Me.oCleGsor.dttECTC
                        bSoloIva = False
                End Select
            End If

            ' Without a header row in the helper there is nothing to complete or save.
            If dttETDoc.Rows.Count = 0 Then
                Return False
            End If

            ' Example: et_impsca_1 = 60, et_impsca_2 = 40 and the others 0 sum to 100; with
            ' et_pagato 100 the instalments stand, while with et_pagato 90
            ' CalcolaScadenzeStandard(True) rebuilds them before the header is copied.
            If bSoloIva Then
                For i = 1 To 8
                    decRestoIva += NTSCDec(Me.dttEt.Rows(0).Item("et_impsca_" & i))
                Next i
                If decRestoIva <> NTSCDec(Me.dttEt.Rows(0).Item("et_pagato")) Then
                    Call Me.CalcolaScadenzeStandard(True)
                End If
            End If

            'Non aggiungo i preventivi collegati perchè gia inseriti in precedenza
            bRes = Me.GeneraDocumento_CompletaTestata(dttETDoc, bEsiste, bSoloIva, New DataTable)

            ' An empty DataTable is passed as the quote table, so the header step adds no quotes;
            ' those come from the body rows.
            If bRes = False Then
                Return False
            End If

            ' Outside a gift card sale, gift card rows with zero price are removed before the body
            ' is copied.
            If Me.bInVenditaGiftCard = False Then
                'Se il documento nasce dallo scontrino sottoscorta allora elimino le eventuali righe di
                'gift card emesse in precedenza 
                rwDaAnnullare = Me.dttEc.Select("xxo_gift <> 'N' And ec_prezzo = 0")
                For n = 0 To rwDaAnnullare.Length - 1
                    rwDaAnnullare(n).Delete()
                Next n
                ' Delete only marks the rows; AcceptChanges removes them so the loop below does
                ' not read deleted rows, which would throw.
                Me.dttEc.AcceptChanges()
            End If

            'Ciclo il dataset originale
            Dim dataTableGiftCard As DataTable
            ' Clone copies the schema of dttEc without rows, giving an empty table of the same
            ' shape that is handed to every body-row call.
            dataTableGiftCard = Me.dttEc.Clone
            ' Rows are processed in order with their index, and the first row whose call returns
            ' False stops the whole generation.
            For i = 0 To Me.dttEc.Rows.Count - 1
                'torna un booleano per interrompere il ciclo
                bRes = Me.GeneraDocumento_AggiungiRigaCorpo(Me.dttEc.Rows(i), i, bSoloIva, dttECDoc, dttPreventivo, dttECTC, dttMOVMATR, dataTableGiftCard)
                If bRes = False Then
                    Return False
                End If
            Next
            ' On the oCleBoll path the eight VAT code, taxable and tax slots are taken from the
            ' retail header, overwriting what the helper computed from the rows.
            If bSoloIva Then
                For i = 1 To 8
                    dttETDoc.Rows(0).Item("et_codiva_" & i) = NTSCDec(Me.dttEt.Rows(0).Item("et_codiva_" & i))
                    dttETDoc.Rows(0).Item("et_imponib_" & i) = NTSCDec(Me.dttEt.Rows(0).Item("et_imponib_" & i))
                    dttETDoc.Rows(0).Item("et_imposta_" & i) = NTSCDec(Me.dttEt.Rows(0).Item("et_imposta_" & i))
                Next i
                ' The twenty tm_ccontr and tm_impcont slots of the helper's ETC row are
                ' overwritten only where they differ from the retail values.
                For i = 1 To 20
                    If NTSCDec(Me.dttEtc.Rows(0).Item("tm_ccontr_" & i)) <> NTSCDec(Me.oCleBoll.dttETC.Rows(0).Item("tm_ccontr_" & i)) Then
                        Me.oCleBoll.dttETC.Rows(0).Item("tm_ccontr_" & i) = NTSCDec(Me.dttEtc.Rows(0).Item("tm_ccontr_" & i))
                    End If
                    If NTSCDec(Me.dttEtc.Rows(0).Item("tm_impcont_" & i)) <> NTSCDec(Me.oCleBoll.dttETC.Rows(0).Item("tm_impcont_" & i)) Then
                        Me.oCleBoll.dttETC.Rows(0).Item("tm_impcont_" & i) = NTSCDec(Me.dttEtc.Rows(0).Item("tm_impcont_" & i))
                    End If
                Next i
            End If

            ' strTipo "D" attaches the first SCHETRASP row to the document helper, "O" to the
            ' order helper; any other value attaches nothing.
            If Me.strTipo = "D" Then
                'Attacco lo schema trasporto
                If Me.dsShared.Tables("SCHETRASP").Rows.Count > 0 Then
                    Me.oCleBoll.dttSCHETRASP.Clear()
                    Me.oCleBoll.dttSCHETRASP.ImportRow(Me.dsShared.Tables("SCHETRASP").Rows(0))
                End If
            ElseIf Me.strTipo = "O" Then
                'Attacco lo schema trasporto
                If Me.dsShared.Tables("SCHETRASP").Rows.Count > 0 Then
                    Me.oCleGsor.dttSCHETRASP.Clear()
                    Me.oCleGsor.dttSCHETRASP.ImportRow(Me.dsShared.Tables("SCHETRASP").Rows(0))
                End If
            End If
            ' "U" updates the reopened document and "N" inserts a new one.
            Select Case NTSCStr(Me.dttEt.Rows(0).Item("et_tipork"))
                Case "B", "Z", "N"
                    If Me.oCleBoll.SalvaDocumento(NTSCStr(IIf(bEsiste, "U", "N"))) = False Then
                        Return False
                    End If
                Case "A", "C", "F", "S"
                    If Me.oCleBoll.SalvaDocumento(NTSCStr(IIf(bEsiste, "U", "N"))) = False Then
                        Return False
                    End If
                    ' Only types A, C, F and S touch gift cards: a gift card sale activates them,
                    ' rows flagged xxo_gift consume them, and otherwise the gift card movements
                    ' tied to the saved document's key are cancelled.
                    If Me.bInVenditaGiftCard Then
                        If Me.oCldGsre.AttivaGiftCard(Me.oCleBoll.dttET, Me.oCleBoll.dttEC) = False Then
                            Return False
                        End If
                    Else
                        If Me.dttEc.Select("xxo_gift <> 'N'").Length > 0 Then
                            If Me.oCldGsre.ConsumaGiftCard(Me.oCleBoll.dttET, Me.dttEc.Select("xxo_gift <> 'N'")) = False Then
                                Return False
                            End If
                        Else
                            If Me.oCldGsre.CancellaMovGiftCard(strDittaCorrente, CLN__STD.NTSCStr(Me.oCleBoll.dttET.Rows(0).Item("et_tipork")), CLN__STD.NTSCInt(Me.oCleBoll.dttET.Rows(0).Item("et_anno")), CLN__STD.NTSCStr(Me.oCleBoll.dttET.Rows(0).Item("et_serie")), CLN__STD.NTSCInt(Me.oCleBoll.dttET.Rows(0).Item("et_numdoc")), Nothing) = False Then
                                Return False
                            End If
                        End If
                    End If
                    ' The prepaid card held in lTessera is charged against the saved header;
                    ' orders do the same after SalvaOrdine.
                    If Me.oCldGsre.ScalaTesseraPrepagata(strDittaCorrente, Me.oCleBoll.dttET, lTessera) = False Then
                        Return False
                    End If
                Case "R", "Q"
                    If Me.oCleGsor.SalvaOrdine(NTSCStr(IIf(bEsiste, "U", "N"))) = False Then
                        Return False
                    End If
                    If Me.oCldGsre.ScalaTesseraPrepagata(strDittaCorrente, Me.oCleGsor.dttET, lTessera) = False Then
                        Return False
                    End If
            End Select
            'Completo la testata (le parti inserite o modificate manualmente)

            Me.dttEt.Rows(0).Item("et_scorpo") = dttETDoc.Rows(0).Item("et_scorpo")

            ' Runs only if body rows added quotes; they are updated against the saved header.
            If dttPreventivo.Rows.Count > 0 Then
                If Me.oCldGsre.AggPreventivo(strDittaCorrente, dttPreventivo, dttETDoc) = False Then
                    Return False
                End If
            End If
            'Elimino le righe evase su_comevas e genero la comanda evasa
            If bEsiste = False Then
                ' Example: when intNuma is 15 and LegNuma now yields 14, the stored number is
                ' raised to 15; when it already yields 15 or more, it is left alone.
                If intNuma > LegNuma(NTSCStr(Me.dttEt.Rows(0).Item("et_tipork")), NTSCStr(Me.dttEt.Rows(0).Item("et_serie")), NTSCInt(Me.dttEt.Rows(0).Item("et_anno"))) Then
                    Call Me.oCldGsre.AggNuma(strDittaCorrente, NTSCStr(Me.dttEt.Rows(0).Item("et_tipork")), NTSCStr(Me.dttEt.Rows(0).Item("et_serie")), NTSCInt(Me.dttEt.Rows(0).Item("et_anno")), intNuma, False, False, "", Nothing)
                End If
                ' For a new document the comanda is saved with "D" and the evaded comanda rows are
                ' deleted; for a reopened one the points previously recorded for it are cancelled
                ' instead.
                If Me.oCldGsre.SalvaComanda(strDittaCorrente, dsShared, "D") = False Then
                    Return False
                End If
                If Me.CancellaComandaEvase(dsShared.Tables("CORPO")) = False Then
                    Return False
                End If
            Else
                If Me.oCldGsre.CancellaPunti(Me.dttEt.Rows(0)) = False Then
                    Return False
                End If
            End If

            ' Writing the number back ties the retail header to the document just created, so a
            ' later run with bEsiste True reopens it.
            If bEsiste = False Then
                Me.dttEt.Rows(0).Item("et_numcom") = intNuma
            End If

            'Aggiorno i punti utilizzati sul documento
            If NTSCInt(Me.dttEt.Rows(0).Item("xx_totpunti")) > 0 Then
                ' Points are saved only for types A, B, C, F and S with a positive xx_totpunti,
                ' using the shop's default series passed through TrascodificaSerie.
                Select Case NTSCStr(Me.dttEt.Rows(0).Item("et_tipork"))
                    Case "A", "B", "C", "F", "S"
                        If Me.oCldGsre.SalvaPunti(Me.dttEt.Rows(0), TrascodificaSerie(NTSCStr(Me.dttNegozio.Rows(0).Item("tb_seriedef")))) = False Then
                            Return False
                        End If
                End Select
            End If

            AggiornaPraticaReso()
            ' The TCO year and season are stored as recent values only when both TCO flags are on
            ' and the sale is new or strTipo is "C".
            If Me.bModTCO AndAlso Me.bAttivaRecentTCO AndAlso (Me.bNew OrElse Me.strTipo = "C") Then
                Call Me.oCldGsre.SaveSettingBus("BSREGSRE", "RECENT", ".", "AnnoTCO", NTSCStr(Me.dttEt.Rows(0).Item("et_annotco")), " ", "NS.", "...", "...")
                Call Me.oCldGsre.SaveSettingBus("BSREGSRE", "RECENT", ".", "CodstagTCO", NTSCStr(Me.dttEt.Rows(0).Item("et_codstag")), " ", "NS.", "...", "...")
            End If

            Return True
        Catch Err As Exception
            ' GestErrorCallThrow decides whether the formatted error is thrown or raised as a
            ' remote event; in the second case the function returns the Boolean default False.
            If GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                Call Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If

        Finally
        End Try
    End Function

#End Region


End Class
