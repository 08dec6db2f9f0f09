' Builds the figurative invoice for a retail receipt, regenerates the return practice tied to the
' current document, deletes the comande referenced by body rows, and loads and recalculates
' promotions. GeneraFatturaFigurativa works through oCleBoll, copying header data from dttEt and
' importing a renamed copy of it as the invoice body. The promotion methods share dttEt, dttEc,
' dttPromo and dsPromoOmaggi with oCleComm. CaricaPromozioni fills dttPromo, and CalcolaPromozioni
' exits early while dttPromo is empty unless a recalculation is forced. Every Catch here either
' rethrows as NTSException or raises a remote error event and returns the type's default value.
Imports System.Data.Common
Imports System.Math
Imports System.Reflection

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    ''' <summary>
    ''' Returns the value of strColumn from dtrRatil, and on the first row (nRow = 0) also drops
    ''' that column from dttStruct. Calling it again with nRow = 0 for the same column fails,
    ''' because Columns.Remove throws once the column is gone; the error then goes through the
    ''' Catch.
    ''' </summary>
    Public Overridable Function ColonnaElaborata(ByVal dtrRatil As DataRow, _
                                                 ByVal strColumn As String, _
                                                 ByVal nRow As Integer, _
                                                 ByRef dttStruct As DataTable) As Object
        Try
            If nRow = 0 Then 'Fotografo la struttura alla prima riga
                dttStruct.Columns.Remove(strColumn)
            End If
            Return dtrRatil(strColumn)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            ' On a handled error the caller gets Nothing rather than a column value.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Creates and saves an invoice of type "A" from the receipt in dttEt. It returns the result of
    ''' SalvaDocumento, or False when numbering is off, when NuovoDocumento fails or when an error
    ''' is handled.
    ''' </summary>
    Public Overridable Function GeneraFatturaFigurativa(ByRef dttOut As DataTable) As Boolean
        Dim dttAppo As DataTable = Nothing
        ' A single space and 0 stay as series and causale when the personalizations are missing or
        ' have no rows.
        Dim strSerieFF As String = " "
        Dim lTipobfFF As Integer = 0
        Dim lNumFFInRetail As Integer
        Dim dttTMPPadre As DataTable
        Dim dtrTMPPadre As DataRow
        Dim ds As DataSet
        Try
            InitExtBoll()
            oCleBoll.ApriDoc(strDittaCorrente, True, "B", 0, " ", 0, ds)
            oCleBoll.ResetVar()
            If LeggiPers("RetailDefSerieFF", dttAppo) Then
                If dttAppo.Rows.Count > 0 Then
                    strSerieFF = NTSCStr(dttAppo.Rows(0)("val"))
                End If
            End If
            If LeggiPers("RetailDefTipobfFF", dttAppo) Then
                If dttAppo.Rows.Count > 0 Then
                    lTipobfFF = NTSCInt(dttAppo.Rows(0)("val"))
                End If
            End If
            ' LegNuma gives the next number for type "A" in the chosen series and the receipt's
            ' year; 0 stops the method before any document is created.
            lNumFFInRetail = LegNuma("A", strSerieFF, NTSCInt(dttEt.Rows(0).Item("et_anno")))
            If lNumFFInRetail = 0 Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130631083549662064, "Prima di creare un nuovo documento è necessario attivare la numerazione del documento")))
                Return False
            End If
            ' These flags are set before NuovoDocumento is called, so they are already in force
            ' while the new document is built.
            oCleBoll.bDisabilitaCheckAnnoData = True
            oCleBoll.bDocDaRetail = True
            If Not oCleBoll.NuovoDocumento(strDittaCorrente, "A", NTSCInt(dttEt.Rows(0).Item("et_anno")), strSerieFF, lNumFFInRetail) Then
                Return False
            End If
            AnnullaAccconf(oCleBoll.dttAccconf)
            oCleBoll.bSaltaAfterInsert = True
            oCleBoll.bDocDaRetail = True
            oCleBoll.bAccontiVerificati = True  'Per non richiedere la verifica degli acconti
            oCleBoll.bNoCalcolaTotali = False
            oCleBoll.strContrFidoInsolinInsDoc = "N"
            'Copio i campi della tessera al padre
            With oCleBoll.dttET.Rows(0)
                .Item("et_conto") = dttEt.Rows(0).Item("et_conto")
                .Item("et_tipobf") = lTipobfFF 'Causale fattura figurativa specifica indicata nelle personalizzazioni
                ' The receipt's warehouse is used only when the new header has none, that is, when
                ' et_magaz is 0.
                If NTSCInt(.Item("et_magaz")) = 0 Then .Item("et_magaz") = dttEt.Rows(0).Item("et_magaz")
                .Item("et_scorpo") = dttEt.Rows(0).Item("et_scorpo") 'Lo scorporo è personalizzabile
                'Preparazione della testata figurativa a partire dal corrispettivo
                dttTMPPadre = dttEt.Copy()
                CambiaPrefissoCampiDatatable(dttTMPPadre, "CORPO", "TESTMAG", "et_", "tm_")
                dttTMPPadre.Columns("tm_numcom").ColumnName = "tm_numdoc"
                dttTMPPadre.Columns("tm_datcom").ColumnName = "tm_datdoc"
                ' Ensures the columns exist before the import, defaulting tm_valuta to 0 and
                ' tm_flfatt to "N".
                If Not dttTMPPadre.Columns.Contains("tm_valuta") Then
                    dttTMPPadre.Columns.Add("tm_valuta", GetType(Integer))
                    dttTMPPadre.Rows(0).Item("tm_valuta") = 0
                End If
                If Not dttTMPPadre.Columns.Contains("tm_flfatt") Then
                    dttTMPPadre.Columns.Add("tm_flfatt", GetType(String))
                    dttTMPPadre.Rows(0).Item("tm_flfatt") = "N"
                End If
                oCleBoll.ImportaCorrispettivoInFatFigurativa(dttTMPPadre)
                ' Runs every imported body row through SettaValoriRiga before the totals are
                ' recalculated.
                For Each dtrTMPPadre In oCleBoll.dttEC.Rows
                    oCleBoll.SettaValoriRiga(dtrTMPPadre)
                Next
                'Per la parte scontistica non viene attualmente gestita la ripartizione del totdoc nei due 
                'mezzi di pagamento, quindi se è presente un pagamento nel SECONDO mezzo questo mi genera errori.
                If NTSCDec(dttEt.Rows(0).Item("et_pagato2")) > 0 Then
                    .Item("et_codpaga") = dttEt.Rows(0).Item("et_codpaga2") 'Copio il mezzo di pagamento
                Else
                    .Item("et_codpaga") = dttEt.Rows(0).Item("et_codpaga") 'Copio il mezzo di pagamento
                End If

                'Ricalcolo i totali visto che ho cambiato le righe
                oCleBoll.CalcolaTotali()

                'Questa è aggiuntiva rispetto a logica precedente, perchè l'indicatore viene modifcato solo nella pagina di pagamento.
                'Quindi prima la logica precedente non la vuole fare e mantiene un corrispettivo at zero.
                'Ma questo crea proprio il problema che poi la prima nota non viene generata perchè tutto pagato.
                .Item("et_pagato2") = 0
                ' With totals recalculated, the whole net amount is booked as paid in the first
                ' method: et_totdoc 100 and et_abbuono 2 give et_pagato 98.
                .Item("et_pagato") = NTSCDec(.Item("et_totdoc")) - NTSCDec(.Item("et_abbuono"))

                'Copio le note di testata
                .Item("et_annotco") = dttEt.Rows(0).Item("et_annotco")
                .Item("et_codstag") = dttEt.Rows(0).Item("et_codstag")

            End With
            ' dttOut is a snapshot taken before SalvaDocumento runs, so values the save assigns
            ' later are not in it.
            dttOut = oCleBoll.dttET.Copy
            Return oCleBoll.SalvaDocumento("N")
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    ''' <summary>
    ''' First deletes any return practice keyed to this document (tipork, anno, serie, numcom), then
    ''' saves the practice held in REPRATRESI under that same key. An edited practice therefore
    ''' replaces the old one, and when REPRATRESI is empty the old one simply stays deleted.
    ''' </summary>
    Public Overridable Sub AggiornaPraticaReso()
        Try
            'Cancello la pratica di reso eventualmente associata all'interno di questo documento
            With MyBase.dsShared.Tables("TESTA").Rows(0)
                oCldGsre.CancellaPraticaDiReso(strDittaCorrente, NTSCStr(.Item("et_tipork")), NTSCInt(.Item("et_anno")), _
                                               NTSCStr(.Item("et_serie")), NTSCInt(.Item("et_numcom")))
            End With
            'Riganero la pratica di reso che il documento aggiunge o modifica
            If MyBase.dsShared.Tables("REPRATRESI").Rows.Count > 0 Then
                ' Only the first row of REPRATRESI receives the document key, although the whole
                ' table is passed to SalvaPraticaDiReso with the store code taken from dttNegozio.
                With MyBase.dsShared.Tables("REPRATRESI").Rows(0)
                    'Assegno la testata del doc alla pratica di reso
                    .Item("pr_tipork") = MyBase.dsShared.Tables("TESTA").Rows(0).Item("et_tipork")
                    .Item("pr_anno") = MyBase.dsShared.Tables("TESTA").Rows(0).Item("et_anno")
                    .Item("pr_serie") = MyBase.dsShared.Tables("TESTA").Rows(0).Item("et_serie")
                    .Item("pr_numdoc") = MyBase.dsShared.Tables("TESTA").Rows(0).Item("et_numcom")
                    oCldGsre.SalvaPraticaDiReso(MyBase.dsShared.Tables("REPRATRESI"), NTSCInt(dttNegozio.Rows(0)("tb_codstab")))
                    ' For type "3" the card is recharged with the practice total, after the
                    ' practice has been saved.
                    If NTSCStr(.Item("pr_tiporeso")) = "3" Then 'Reso parziale
                        Call RicaricaTessera(NTSCDec(.Item("pr_totpratica")))
                    End If
                End With
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub
    ''' <summary>
    ''' Rows are selected with xxo_comanda &gt; 0 and sorted by it, so equal numbers sit next to
    ''' each other. CancellaComanda is called once per distinct number: 5, 5, 7 gives calls for 5
    ''' and 7. Rows with a null or zero comanda are never passed on.
    ''' </summary>
    Public Overridable Function CancellaComandaEvase(ByVal dttCorpo As DataTable) As Boolean
        Try
            Dim dtrFilter() As DataRow = dttCorpo.Select("xxo_comanda > 0", "xxo_comanda")
            Dim lCounter As Integer
            For lCounter = 0 To dtrFilter.Length - 1
                If lCounter > 0 AndAlso NTSCInt(dtrFilter(lCounter).Item("xxo_comanda")) = NTSCInt(dtrFilter(lCounter - 1).Item("xxo_comanda")) Then
                    Continue For
                End If
                'Invoco la funzione solo se la comanda cambia
                oCldGsre.CancellaComanda(strDittaCorrente, NTSCInt(dtrFilter(lCounter).Item("xxo_comanda")), Nothing)
            Next
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    ''' <summary>
    ''' Loads the promotions valid for the receipt's customer, destination, promo date and time,
    ''' card, cash register and store into dttPromo and dsPromoOmaggi. It returns True at once when
    ''' bModGPE is off.
    ''' </summary>
    Public Overridable Function CaricaPromozioni() As Boolean
        Try
            Dim lStrutPromo As New DataTable
            Dim numBlocchi(0) As Integer
            Dim lCodtipandFatt As Integer
            Dim dtrEC As DataRow
            Dim lCounter As Integer
            If Not bModGPE Then
                Return True
            End If
            'Cancello tutti gli omaggi ancora non salvati
            If Not bInApertura Then
                ' AcceptChanges finalizes these deletions, so the removed gift rows do not stay in
                ' dttEc as Deleted rows.
                Dim dtrProvvEC() As DataRow = dttEc.Select("ec_tiporiga = 'S'")
                For lCounter = 0 To dtrProvvEC.Length - 1
                    dtrEC = dtrProvvEC(lCounter)
                    dtrEC.Delete()
                Next
                dttEc.AcceptChanges()
            End If
            ' The card number is passed as the single block of the numBlocchi array.
            numBlocchi(0) = lTessera
            If LeggiPers("RetailCausalePromoScontiPiede", lStrutPromo) Then
                lCodtipandFatt = NTSCInt(lStrutPromo.Rows(0)("val"))
            End If
            ' Falls back to lCausaleScontiPiede when the personalization is missing or holds 0.
            If lCodtipandFatt = 0 Then
                lCodtipandFatt = lCausaleScontiPiede
            End If
            oCleComm.CaricaPromozioni(strDittaCorrente, "BEREGSRE", NTSCInt(dttEt.Rows(0)("et_conto")), _
                                                            NTSCInt(dttEt.Rows(0)("et_coddest")), _
                                                            NTSCDate(dttEt.Rows(0)("et_datpromo")), _
                                                            NTSCDec(dttEt.Rows(0)("et_orpromo")), numBlocchi, _
                                                            NTSCInt(dttPC.Rows(0).Item("tb_codrere")), _
                                                            NTSCInt(dttNegozio.Rows(0).Item("tb_codstab")), _
                                                            lCodtipandFatt, dttPromo, dsPromoOmaggi)
            ' The loaded promotions are marked Unchanged, and AGGIPROMO tells the listener to
            ' refresh.
            dttPromo.AcceptChanges()
            Me.ThrowRemoteEvent(New NTSEventArgs("AGGIPROMO", ""))
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    ''' <summary>
    ''' Same as calling CalcolaPromozioni(False).
    ''' </summary>
    Public Overridable Function CalcolaPromozioni() As Boolean
        Try

            CalcolaPromozioni = CalcolaPromozioni(False)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function


    ''' <summary>
    ''' A custom implementation found by CheckInvokeCustomFunction takes over and supplies the
    ''' result; otherwise the call goes on with bAncheSeAperto = False.
    ''' </summary>
    Public Overridable Function CalcolaPromozioni(ByVal bForzaRicalcola As Boolean) As Boolean
        Try
            Dim objResult As Object = Nothing
            Dim ArgList As New ArrayList(New Object() {bForzaRicalcola})

            If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod, ArgList, objResult) Then
                Return CType(objResult, Boolean)
            End If

            Return CalcolaPromozioni(bForzaRicalcola, False)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function


    Public Overridable Function CalcolaPromozioni(ByVal bForzaRicalcola As Boolean, _
                                                  ByVal bAncheSeAperto As Boolean) As Boolean
        Dim dtrFilter() As DataRow
        Dim dtrAccorpa() As DataRow
        Dim strFilter As String = ""
        Dim lCounter As Integer = 0
        Dim objResult As Object = Nothing
        Dim ArgList As New ArrayList(New Object() {bForzaRicalcola, bAncheSeAperto})
        Dim NTSPromoz As NTSPromozioni


        If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod, ArgList, objResult) Then
            Return CType(objResult, Boolean)
        End If

        ' Re-entry guard: bInCalcoloPromo is true while a recalculation is running, so nested
        ' calls, such as those from events raised during it, return True without work.
        If bInCalcoloPromo OrElse bDaEdCodart Then
            Return True
        End If
        ' An existing document that is not of type "C" only gets its totals recalculated, unless
        ' bAncheSeAperto is set.
        If Not bAncheSeAperto And Not bNew And strTipo <> "C" Then
            Call CalcolaTotali()
            Return True
        End If
        Try
            ' The Finally block also runs for these early returns, so flags are reset and totals
            ' recalculated even when nothing else is done.
            If Not bModGPE Then
                Return True
            End If
            If dttEc.Rows.Count = 0 Then
                dttEt.Rows(0)("xx_totpunti") = 0
                Return True
            End If
            If Not bForzaRicalcola And dttPromo.Rows.Count = 0 Then
                Return True
            End If
            bInCalcoloPromo = True
            Call AvvioLogPromozioni()
            dtrFilter = dttEc.Select("", "", DataViewRowState.Added)
            dttEc.AcceptChanges()
            ' The NTSPromozioni object receives the receipt, promotion and gift tables plus
            ' parameters, including the causale resolved with the same fallback as
            ' CaricaPromozioni.
            NTSPromoz = IstanziaNTSPromozioni()
            With NTSPromoz
                .dttPromo = dttPromo
                .dsPromoOmaggi = dsPromoOmaggi
                .dttEc = dttEc
                .dttEt = dttEt
                .dttOmaggi = dttOmaggi
                With .Parametri
                    .strDitta = strDittaCorrente
                    .bDaGPV = True
                    .strCodRepc = NTSCStr(dttPC.Rows(0).Item("tb_codrepc"))
                    .strPromoNoStornoResi = strPromoNoStornoResi
                    .nPeacIvainc = nPeacIvainc
                    .strStampaRigaOmaggi = strStampaRigaOmaggi
                    .lCodivaOmaggi = lCodivaOmaggi
                    .strOmaggiDesel = strOmaggiDesel
                    Dim dttLeg As New DataTable
                    If LeggiPers("RetailCausalePromoScontiPiede", dttLeg) Then
                        .lCausaleScontiPiede = NTSCInt(dttLeg.Rows(0)("val"))
                    End If
                    If .lCausaleScontiPiede = 0 Then
                        .lCausaleScontiPiede = lCausaleScontiPiede
                    End If
                End With
            End With
            LogPromozioni("Annullamento promozioni...")
            ' Lets events raised by oCleComm during annulment and calculation reach this class;
            ' the handler is removed in Finally so repeated calls do not stack it.
            AddHandler oCleComm.RemoteEvent, AddressOf Belbmenu_GestisciEventiEntity
            ' Order matters: promotions are annulled first, then rows are merged, then promotions
            ' are recalculated on the merged body.
            oCleComm.AnnullaPromozioni(NTSPromoz)
            If bAccorpaRighePerArticolo Then
                'Accorpo le righe del corpo, perchè nella operazione di accorpamento riga non considero l'umprz,
                'quindi qualunque riga si vada ad accorpare potrebbe avere un clone sciolto con Umprz diversa, 
                'questo causa un errore in fase di ricalcolo e fanno casino le promo stesse
                LogPromozioni("Accorpamento righe del corpo...")
                For lCounter = dttEc.Rows.Count - 1 To 0 Step -1
                    If dttEc.Rows(lCounter).RowState = DataRowState.Deleted Then
                        Continue For
                    End If
                    ' Discount rows and rows with VVVVV in the serial are never merged; neither
                    ' are rows with an order link, return, gift or comanda marker, or rows that
                    ' are not ec_stasino "S".
                    If NTSCStr(dttEc.Rows(lCounter).Item("ec_codart")) = "D" OrElse _
                        NTSCStr(dttEc.Rows(lCounter).Item("ec_matric")).Contains("VVVVV") OrElse _
                        NTSCInt(dttEc.Rows(lCounter).Item("ec_ornum")) <> 0 OrElse _
                        NTSCStr(dttEc.Rows(lCounter).Item("xxo_reso")) = "R" OrElse _
                        NTSCStr(dttEc.Rows(lCounter).Item("xxo_reso")) = "D" OrElse _
                        NTSCStr(dttEc.Rows(lCounter).Item("xxo_gift")) <> "N" OrElse _
                        NTSCStr(dttEc.Rows(lCounter).Item("ec_stasino")) <> "S" OrElse _
                        NTSCInt(dttEc.Rows(lCounter).Item("xxo_comanda")) <> 0 Then
                        Continue For
                    End If
                    ' Single quotes in codes are doubled so the Select filter literal stays well
                    ' formed. A match needs the same article, tctaglia and umprz, a non-negative
                    ' quantity, no lot and none of the excluded markers.
                    strFilter = "ec_codart = '" & NTSCStr(dttEc.Rows(lCounter).Item("ec_codart")).Replace("'", "''") & "'" & _
                                " AND ec_stasino = 'S' AND ec_riga <> " & NTSCInt(dttEc.Rows(lCounter).Item("ec_riga")) & _
                                " AND ec_tctaglia = '" & NTSCStr(dttEc.Rows(lCounter).Item("ec_tctaglia")).Replace("'", "''") & "'" & _
                                " AND ec_quant >= 0 " & _
                                " AND (ec_matric NOT LIKE '%VVVVV%' OR ec_matric IS NULL)" & _
                                " AND ec_ornum = 0" & _
                                " AND ISNULL(xxo_reso, ' ') NOT IN ('R','D') " & _
                                " AND xxo_gift = 'N'" & _
                                " AND xxo_comanda IS NULL " & _
                                " AND ec_umprz = " & CStrSQL(dttEc.Rows(lCounter).Item("ec_umprz")) & _
                                " AND ec_lotto = 0 "
                    ' The current row's quantity goes into the first match and the row is deleted:
                    ' quantities 2 and 1 for the same article become one row of 3.
                    dtrAccorpa = dttEc.Select(strFilter)
                    If dtrAccorpa.Length > 0 Then 'se C'è accorpo le righe
                        dtrAccorpa(0).Item("ec_quant") = NTSCDec(dttEc.Rows(lCounter).Item("ec_quant")) + NTSCDec(dtrAccorpa(0).Item("ec_quant"))
                        dttEc.Rows(lCounter).Delete()
                    End If
                Next
                ' Removes the rows deleted by merging from dttEc.
                dttEc.AcceptChanges()
            End If
            ' Reached with no promotions only when bForzaRicalcola was set, after annulment and
            ' merging have already run.
            If dttPromo.Rows.Count = 0 Then
                Return True
            End If
            LogPromozioni("Inizio ricalcolo promozioni...")
            bNonValidare = True
            oCleComm.CalcolaPromozioni(NTSPromoz)
            bNonValidare = False
            ' Rows deleted during the recalculation can no longer be reset to Added; the empty
            ' Catch skips them.
            For lCounter = 0 To dtrFilter.Length - 1
                Try
                    dtrFilter(lCounter).AcceptChanges()
                    dtrFilter(lCounter).SetAdded()
                Catch ex As Exception
                End Try
            Next
            'Visto che le righe con stasino = S vengono aggiunte dopo essere state cancellate rischiamo di avere le righe in 
            'ordine non ottimale. Se poi vado a salvare il docuento in una riga successiva al salvataggio non prendo gli sconti di piede
            'Mi tocca importarlo nuovamente....sigh.... 
            Me.ThrowRemoteEvent(New NTSEventArgs("AGGIPROMO", ""))
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            ' Cleanup for every path through Try: stops logging, detaches the handler, clears the
            ' flags and recalculates totals.
            Me.StopLogPromozioni()
            If Not oCleComm Is Nothing Then
                RemoveHandler oCleComm.RemoteEvent, AddressOf Belbmenu_GestisciEventiEntity
            End If
            bInCalcoloPromo = False
            bNoSalvaRiga = False
            bNonValidare = False
            Call CalcolaTotali()
            NTSPromoz = Nothing
        End Try
    End Function

End Class
