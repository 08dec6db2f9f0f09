' This partial class handles the rows of a retail sale. It brings a barcoded order ("comanda")
' into the row table dttEc and recalculates the document totals. VerificaBarcodeComanda validates
' the scanned order, and ImportaComanda copies its lines into dttEc, classifies each line and
' reapplies promotions. CalcolaTotali fills a CLELBMENU.Parametri from header fields and class
' settings, and CalcolaTotaliFase2 runs CalcolaDoc on oCleComm and writes the results back into
' dttEt and dttEtc. The flag bInCalcoloPromo is shared between import and totals, and every method
' routes errors through GestErrorCallThrow, which either rethrows them or raises them as remote
' events.
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports System.Math
Imports System.Drawing.Printing

Partial Public Class CLEREGSRE
    Inherits CLERECORE

#Region "Dichiarazioni"

#End Region

#Region "Metodi"
    ''' <summary>
    ''' bPCFittizio is read from the first dttTabrepc row after GetPcNameNoImpersonifica runs, and
    ''' becomes True only when tb_fittizio is "S". An empty table leaves the flag as it was.
    ''' </summary>
    Public Overridable Sub VerificaPuntoCassaFittizio()
        Try
            GetPcNameNoImpersonifica(False)

            If dttTabrepc.Rows.Count > 0 Then
                bPCFittizio = NTSCStr(dttTabrepc.Rows(0)("tb_fittizio")) = "S"
            End If
        Catch ex As Exception
            ' Same error pattern throughout: GestErrorCallThrow chooses between rethrowing as
            ' NTSException and sending the message as a remote event, in which case a function
            ' falls through and returns its default (False).
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns False only when the barcode is not an order barcode, so the caller can treat it as
    ''' something else. Once it is recognised as an order it returns True, even when the order is
    ''' rejected with a message. Example: the marker followed by "000123" gives strNum "000123",
    ''' trimmed to "123", so order number 123.
    ''' </summary>
    Public Overridable Function VerificaBarcodeComanda(ByVal strBarcode As String) As Boolean
        Dim dsCom As DataSet = Nothing

        Try
            ' Orders are handled only for documents of type "C"; every other type returns False
            ' immediately.
            If strTipo <> "C" Then Return False
            If Not strBarcode.StartsWith(strMarcatoreBarcodeComande, StringComparison.CurrentCultureIgnoreCase) Then Return False
            Dim strNum As String = strBarcode.Substring(strMarcatoreBarcodeComande.Length)
            Dim nNum As Integer = NTSCInt(strNum.TrimStart("0"c))

            ' dsCom must come back with a TESTA table (order header) and a CORPO table (order
            ' lines), both used below and in ImportaComanda.
            oCldGsre.ApriComanda(strDittaCorrente, nNum, dsCom)

            If dsCom.Tables("TESTA").Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130794310092732609, "La comanda non esiste")))
                Return True
            End If

            ' Rejects the order only when the document already carries a specific customer that
            ' differs from the order's. With the generic customer lClienteGenerico any order is
            ' accepted, and ImportaComanda then takes over the order's account.
            If NTSCInt(dsCom.Tables("TESTA").Rows(0)("tc_conto")) <> NTSCInt(dttEt.Rows(0)("et_conto")) AndAlso NTSCInt(dttEt.Rows(0)("et_conto")) <> lClienteGenerico Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130794311252757527, "La comanda da importare è intestata ad un conto diverso da quello impostato in testata.")))
                Return True
            End If

            'Verifico che non sia già stata importata
            If dttEc.Select("xxo_comanda = " & nNum).Length > 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130794315910780214, "La comanda è già stata importata.")))
                Return True
            End If

            'Verifico che l'origine sia il negozio in cui sto lavorando
            If oCldGsre.RitornaStabilimentoDaPuntoCassa(strDittaCorrente, NTSCStr(dsCom.Tables("TESTA").Rows(0)("tc_codrepc"))) <> NTSCInt(dttNegozio.Rows(0)("tb_codstab")) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130794489563645788, "La comanda non è stata creata in questo negozio.")))
                Return True
            End If

            ' The Boolean result of the import is not checked; the method reports True once all
            ' checks pass.
            ImportaComanda(dsCom)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Copies one order into the document. The header takes the order's account and destination
    ''' only while it still holds the generic customer. Each order line becomes a new dttEc row, and
    ''' promotions are loaded and calculated once at the end.
    ''' </summary>
    Public Overridable Function ImportaComanda(ByVal dsComanda As System.Data.DataSet) As Boolean
        Try
            With dttEt.Rows(0)
                ' For a specific customer the header is left alone; VerificaBarcodeComanda has
                ' already required the accounts to match in that case.
                If NTSCInt(.Item("et_conto")) = lClienteGenerico Then
                    'Controllo che il conto non sia già stato impostato
                    If NTSCInt(.Item("et_conto")) <> NTSCInt(dsComanda.Tables("TESTA").Rows(0)("tc_conto")) Then
                        .Item("et_conto") = dsComanda.Tables("TESTA").Rows(0)("tc_conto")
                    End If
                    If NTSCInt(.Item("et_coddest")) <> NTSCInt(dsComanda.Tables("TESTA").Rows(0)("tc_coddest")) Then
                        .Item("et_coddest") = dsComanda.Tables("TESTA").Rows(0)("tc_coddest")
                    End If
                End If
            End With

            ' While this flag is True, CalcolaTotali returns at once, so adding rows does not
            ' trigger repeated total calculations. The Finally block clears it even if a row
            ' fails.
            bInCalcoloPromo = True

            For Each dtrTC As DataRow In dsComanda.Tables("CORPO").Rows
                dttEc.Rows.Add()
                With dttEc.Rows(dttEc.Rows.Count - 1)
                    .Item("codditt") = "." : .Item("codditt") = strDittaCorrente
                    ' This order number on each row is what the duplicate check in
                    ' VerificaBarcodeComanda searches, so importing the same order twice is
                    ' refused.
                    .Item("xxo_comanda") = dsComanda.Tables("TESTA").Rows(0)("tc_numcom")

                    ' Every CORPO column with the mc_ prefix, except the order number and line
                    ' number, is copied to the dttEc column with the ec_ prefix, e.g. mc_quant to
                    ' ec_quant. Each such column must exist in dttEc.
                    For Each dc As DataColumn In dsComanda.Tables("CORPO").Columns
                        If dc.ColumnName.StartsWith("mc_") AndAlso dc.ColumnName <> "mc_numcom" AndAlso dc.ColumnName <> "mc_riga" Then
                            .Item(dc.ColumnName.Replace("mc_", "ec_")) = dtrTC(dc.ColumnName)
                        End If
                    Next

                    ' Runs after the copy because DeterminaReso reads ec_quant and ec_causale, and
                    ' DeterminaGiftBuono reads ec_matric, from the freshly filled row.
                    DeterminaReso(dttEc.Rows(dttEc.Rows.Count - 1))
                    DeterminaGiftBuono(dttEc.Rows(dttEc.Rows.Count - 1))
                End With
            Next

            bInCalcoloPromo = False

            ' Called after bInCalcoloPromo is cleared, so the promotion pass sees all imported
            ' rows at once.
            CaricaPromozioni()
            CalcolaPromozioni(True)

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        Finally
            bInCalcoloPromo = False
        End Try
    End Function

    ''' <summary>
    ''' Marks a row with a negative quantity as a return ("R") or a defective item ("D"), according
    ''' to which configured reason code its ec_causale matches. A missing setting counts as code 0.
    ''' Example: quantity -1 with causale equal to RetailDefResoCaum gives "R". If both settings are
    ''' equal, "R" wins. A matching-neither or positive-quantity row keeps its xxo_reso unchanged.
    ''' </summary>
    Public Overridable Sub DeterminaReso(ByVal dtrEc As DataRow)
        Try
            If NTSCDec(dtrEc("ec_quant")) < 0 Then
                Dim dttPers As DataTable = Nothing
                Dim nCausaleReso As Integer
                Dim nCausaleDiffettoso As Integer

                If LeggiPers("RetailDefResoCaum", dttPers) Then
                    nCausaleReso = NTSCInt(dttPers.Rows(0)("val"))
                Else
                    nCausaleReso = 0
                End If

                If LeggiPers("RetailDefDifeCaum", dttPers) Then
                    nCausaleDiffettoso = NTSCInt(dttPers.Rows(0)("val"))
                Else
                    nCausaleDiffettoso = 0
                End If

                Dim nCausale As Integer = NTSCInt(dtrEc("ec_causale"))
                If nCausale = nCausaleReso Then
                    dtrEc("xxo_reso") = "R"
                ElseIf nCausale = nCausaleDiffettoso Then
                    dtrEc("xxo_reso") = "D"
                End If
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rechecks the gift card state and then validates the row's serial number (ec_matric) as a
    ''' voucher.
    ''' </summary>
    Public Overridable Sub DeterminaGiftBuono(ByVal dtrEc As DataRow)
        Try
            ReCheckGiftCard()
            ValidaBuono(dtrEc, NTSCStr(dtrEc("ec_matric")), Nothing)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Recomputes every row through SettaValoriRiga and closes each row's edit with EndEdit, so the
    ''' recalculated values are committed row by row.
    ''' </summary>
    Public Overridable Sub CambioScontiTest()
        Try
            For Each dtrEc As DataRow In dttEc.Rows
                SettaValoriRiga(dtrEc)
                dtrEc.EndEdit()
            Next

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Pushes header values into every row, but only when nMagimp is 0. A zero or empty argument
    ''' means "keep the row's own value". Afterwards AcceptChanges resets all row states to
    ''' Unchanged, including rows that were Added.
    ''' </summary>
    Public Overridable Sub CambioDatiTestataInGriglia(ByVal nCodese As Integer, ByVal nMagaz As Integer, ByVal nMagaz2 As Integer, ByVal nMagimp As Integer, _
                                                      ByVal nControp As Integer, ByVal lCommeca As Integer, ByVal strDatCons As String, ByVal strSubcommeca As String)
        Try
            If nMagimp = 0 Then
                For Each dtrEc As DataRow In dttEc.Rows
                    If nCodese <> 0 Then dtrEc("ec_codiva") = nCodese
                    If nMagaz <> 0 Then dtrEc("ec_magaz") = nMagaz
                    If nMagaz2 <> 0 Then dtrEc("ec_magaz2") = nMagaz2
                    If nControp <> 0 Then dtrEc("ec_controp") = nControp
                    If lCommeca <> 0 Then dtrEc("ec_commeca") = lCommeca
                    If strDatCons <> "" Then dtrEc("ec_datcons") = strDatCons
                    If strSubcommeca <> "" Then dtrEc("ec_subcommeca") = strSubcommeca

                Next
                dttEc.AcceptChanges()
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Convenience overload for callers that do not need the header results; the main overload
    ''' creates its own OutTestata.
    ''' </summary>
    Public Overridable Function CalcolaTotali() As Boolean
        Try
            Return CalcolaTotali(Nothing)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Calculates the document through CalcolaTotaliFase2, then fills display totals, the eight VAT
    ''' slots and the twenty counter-account slots. It also sums sold and returned quantities when
    ''' requested, and finally resets gift card prices.
    ''' </summary>
    Public Overridable Function CalcolaTotali(ByRef oTestata As CLELBMENU.OutTestata) As Boolean
        Dim oclPar As New CLELBMENU.Parametri
        Dim oCorpo() As CLELBMENU.OutCorpo
        Dim i As Integer
        Dim dTotResi As Decimal
        Try
            ' Skipped while ImportaComanda is adding rows, and when there is no header row to work
            ' on.
            If bInCalcoloPromo Then Return True
            If dttEt.Rows.Count = 0 Then Return True

            oTestata = New CLELBMENU.OutTestata()

            dttEc.AcceptChanges()
            ' VB ReDim takes the upper bound, so the array has one more slot than dttEc has rows.
            ReDim oCorpo(dttEc.Rows.Count)

            'Imposto i parametri di input 
            With oclPar
                .strNomProg = "BSREGSRE"
                .bNew = bNew
                .bDocEmesso = True 'Non sempre è new ad es. è in modifica quando arriva qui.
                .bCalcolaBolli = dttEt.Rows(0)("et_flboll").ToString() = "S"
                ' Packages (colli) are calculated only when bCalcolaColli is set and
                ' bNonCalcolaColli is not.
                .bCalcolaColli = Not bNonCalcolaColli And bCalcolaColli
                .bCalcolaColliPesiSuDocAperti = bCalcolaColliPesiSuDocAperti
                .bCalcolaPesoLordo = bCalcolaPesoLordo
                .bCalcolaPesoNetto = bCalcolaPesoNetto
                .bCalcPesi = (strCalcPesi = "S")
                .bNoPesiSuRigheKitFittizie = bNoPesiSuRigheKitFittizie
                .bNonCalcolaProvvig = False
                .bSbloccaIva = False
                .bSegueFatt = False
                .strCalcolaSpeseTrasp = strCalcolaSpeseTrasp
                .bUsaVettore1perCalcoloSpeseTrasp = bUsaVettore1perCalcoloSpeseTrasp 'funziona SOLO in caso di 1 vettore massimo

                .nGestScostAcconti = 0 'NON DATO DAL CLIENTE
                .dImpoScostAcconti = 0 'NON DATO DAL CLIENTE

                'ORA FISSE MI DA ERRORE SU FUNZ. CALCOLO PROVVIG.- ESTTN01- NON PERO' SULLA TESTATA MA SULLE RIGHE DELLO STESSO DOCUMENTO

                .nCodese = NTSCInt(dttEt.Rows(0)("et_codese"))
                .nPeacIva15 = nPeacIva15
                .nPeacIvainc = nPeacIvainc

                .nPeveIva15 = nPeveIva15
                ' The VAT rate code is chosen by et_datcom: before strPeveIvaInc3Fine it uses
                ' nPeveIvaInc3, otherwise before strPeveIvaInc2Fine it uses nPeveIvaInc2,
                ' otherwise nPeveIvaInc.
                If NTSCDate(dttEt.Rows(0)("et_datcom")) < NTSCDate(strPeveIvaInc3Fine) Then
                    .nPeveIvaInc = nPeveIvaInc3
                ElseIf NTSCDate(dttEt.Rows(0)("et_datcom")) < NTSCDate(strPeveIvaInc2Fine) Then
                    .nPeveIvaInc = nPeveIvaInc2
                Else
                    .nPeveIvaInc = nPeveIvaInc
                End If
                .bDeterminaBolliSuOperazEsenti = False
                .bIncassoTotalePagContanti = bIncassoTotalePagContanti 'Incasso automatico in contanti pro-forma
            End With

            If CalcolaTotaliFase2(dttEt, oclPar, oTestata, oCorpo) Then
                ' Spese for display include VAT, and xx_totale excludes gifts: merchandise 100
                ' with gifts (omag) 10 gives 90.
                dttEt.Rows(0)("xx_totspese") = oTestata.dTotSpese + oTestata.dTotIva
                dttEt.Rows(0)("xx_totimpon") = oTestata.dTotImpon
                dttEt.Rows(0)("xx_totiva") = oTestata.dTotIva
                dttEt.Rows(0)("xx_totale") = oTestata.dTotMerce - oTestata.dTotomag

                ' Type "O" documents keep their stored VAT and counter-account breakdown. Values
                ' are written only when they differ, so an unchanged field is not modified.
                If strTipo <> "O" Then
                    'Nelle spese salvo anche la suddivisione bolli per aliquota
                    For i = 1 To 8
                        ' Header slots are numbered 1 to 8, while the result arrays are
                        ' zero-based, hence i - 1.
                        If NTSCDec(dttEt.Rows(0)("et_codiva_" & i)) <> NTSCDec(oTestata.nCodiva(i - 1)) Then
                            dttEt.Rows(0)("et_codiva_" & i) = oTestata.nCodiva(i - 1)
                        End If
                        If NTSCDec(dttEt.Rows(0)("et_imponib_" & i)) <> NTSCDec(oTestata.dImponib(i - 1)) Then
                            dttEt.Rows(0)("et_imponib_" & i) = oTestata.dImponib(i - 1)
                        End If
                        If NTSCDec(dttEt.Rows(0)("et_imposta_" & i)) <> NTSCDec(oTestata.dImposta(i - 1)) Then
                            dttEt.Rows(0)("et_imposta_" & i) = oTestata.dImposta(i - 1)
                        End If
                    Next

                    ' Requires dttEtc to have a first row holding 20 counter-account/amount pairs.
                    For i = 1 To 20
                        If NTSCDec(dttEtc.Rows(0)("tm_ccontr_" & i)) <> NTSCDec(oTestata.nCcontr(i - 1)) Then
                            dttEtc.Rows(0)("tm_ccontr_" & i) = oTestata.nCcontr(i - 1)
                        End If
                        If NTSCDec(dttEtc.Rows(0)("tm_impcont_" & i)) <> NTSCDec(oTestata.dImpocont(i - 1)) Then
                            dttEtc.Rows(0)("tm_impcont_" & i) = oTestata.dImpocont(i - 1)
                        End If
                    Next
                End If
            End If

            ' Rows of type "S" are left out of both sums. Rows marked D or R add to the returns,
            ' and all others (including rows with a NULL marker, which would otherwise fail the <>
            ' test) add to the sold quantity. Returns with quantities -1 and -2 give
            ' xx_calcresitot 3.
            If bVisTotQtaResi Then
                Dim rwQtaDoc() As DataRow = dttEc.Select("ec_tiporiga <> 'S' AND ((xxo_reso <> 'D' AND xxo_reso <> 'R') OR xxo_reso IS NULL)")
                Dim rwQtaRes() As DataRow = dttEc.Select("ec_tiporiga <> 'S' AND xxo_reso IN ('D', 'R')")
                dTotResi = 0
                For i = 0 To rwQtaDoc.Length - 1
                    dTotResi += NTSCDec(rwQtaDoc(i)("ec_quant"))
                Next
                dttEt.Rows(0)("xx_calcqtatot") = dTotResi

                dTotResi = 0
                For i = 0 To rwQtaRes.Length - 1
                    dTotResi += NTSCDec(rwQtaRes(i)("ec_quant"))
                Next
                dttEt.Rows(0)("xx_calcresitot") = -dTotResi
            End If

            ' Runs after totals are stored, whether or not CalcolaDoc succeeded.
            RisettaPrezziGiftCard()

            ' "AGGIPROMO" asks the interface to refresh when bAggiornaInterfacciaDaCalcolaTotali
            ' is set.
            If bAggiornaInterfacciaDaCalcolaTotali Then
                ThrowRemoteEvent(New NTSEventArgs("AGGIPROMO", ""))
            End If

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        Finally
            oclPar = Nothing
            oCorpo = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs CalcolaDoc over the header row and all of dttEc, with an empty DataTable as the second
    ''' table. Any error text is raised as an event even when the call succeeds. Header totals are
    ''' written only on success, and the success flag is returned to CalcolaTotali.
    ''' </summary>
    Public Overridable Function CalcolaTotaliFase2(ByRef dttET As DataTable, ByRef oclPar As CLELBMENU.Parametri, ByRef oTestata As CLELBMENU.OutTestata, ByRef oCorpo() As CLELBMENU.OutCorpo) As Boolean

        Try
            Dim bolOk As Boolean
            Dim Errore As String = ""
            bolOk = DirectCast(oCleComm, CLELBMENU).CalcolaDoc(strDittaCorrente, oclPar, dttET.Rows(0), New DataTable, dttEc, oTestata, oCorpo, Errore)
            If Errore <> "" Then
                ThrowRemoteEvent(New NTSEventArgs("", Errore))
            End If
            If bolOk Then
                With dttET.Rows(0)
                    .Item("et_totcoll") = ArrDblEcc(oTestata.dTotcoll, 0)
                    .Item("et_peso") = oTestata.dPeso
                    .Item("et_pesonetto") = oTestata.dPesonetto
                    .Item("et_impprov") = oTestata.dImpprov
                    .Item("et_totprov") = oTestata.dTotprov
                    .Item("et_totprov2") = oTestata.dTotprov2
                    .Item("et_totlordo") = oTestata.dTotlordo
                    .Item("et_totmerce") = oTestata.dTotMerce
                    .Item("et_totomag") = oTestata.dTotomag
                    .Item("et_totdoc") = oTestata.dTotdoc
                    .Item("et_abbuono") = oTestata.dAbbuono
                    .Item("et_pagato") = oTestata.dPagato
                    .Item("et_speinc") = oTestata.dSpeinc
                    .Item("et_speacc") = oTestata.dSpeacc
                    .Item("et_bolli") = oTestata.dBolli

                    ' Uses et_abbuono as just written from dAbbuono: document 120, abbuono 2,
                    ' gifts 10 give 108 to pay.
                    .Item("xx_dapagare") = oTestata.dTotdoc - NTSCDec(dttET.Rows(0)("et_abbuono")) - oTestata.dTotomag

                    ' Change due is the negated remainder: a remainder of -5 gives et_resto 5.
                    .Item("et_resto") = -oTestata.dRimanenza
                    .Item("xx_totquant") = oTestata.dTotquant
                End With
            End If
            Return bolOk
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try

    End Function
#End Region

End Class
