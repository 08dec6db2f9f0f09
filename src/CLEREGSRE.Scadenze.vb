' Builds and checks the payment schedule of a document whose header is the first row of dttEt,
' which has eight instalment slots in the columns et_tippaga_n, et_datsca_n and et_impsca_n.
' ApriScadenze checks that a payment code and a valid document type are set, then calls
' CalcolaScadenzeStandard. That method works out the amount still to pay, gets a schedule from
' oCleComm.CalcolaScad, and either writes the schedule into the slots or keeps the stored one. In
' every method, when GestErrorCallThrow is false, an exception is reported through
' ThrowRemoteEvent and the Boolean result stays False.
Imports SytaVan.GLOBALS
Imports SytaVan.CLN__STD

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    ''' <summary>
    ''' Only rows added or modified since the last AcceptChanges are checked, so unchanged and
    ''' deleted rows never block the save. An exception that is not rethrown leaves the result
    ''' False.
    ''' </summary>
    Public Overridable Function TestPreSalvaIMPE(ByRef dttZoom As DataTable) As Boolean
        Try
            ' Passing Nothing for both the filter and the sort returns every row in the requested
            ' states, in table order.
            Dim drwRow() As DataRow = dttZoom.Select(Nothing, Nothing, DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)
            Dim i As Integer
            For i = 0 To drwRow.Length - 1
                ' This applies only to rows flagged "C": a quantity to fulfil greater than or equal
                ' to the residual quantity blocks the save. The first such row stops the check.
                If NTSCDec(drwRow(i).Item("xx_quadaeva")) >= NTSCDec(drwRow(i).Item("xx_qtares")) And drwRow(i).Item("xx_flevasdaeva").ToString = "C" Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129463756892547445, "Attenzione!" & vbCrLf & "E' obbligatorio evadere a saldo la riga" & vbCrLf & "quando la quantità da evadere supera o è uguale a quella evadibile.")))
                    TestPreSalvaIMPE = False
                    Exit Function
                End If
            Next
            ' Reached only when every selected row passed, which includes the case where no row
            ' was selected.
            TestPreSalvaIMPE = True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        End Try
    End Function

    ''' <summary>
    ''' When a precondition fails, all eight instalment slots are blanked so the header never keeps
    ''' a schedule without a payment code or valid document type. Otherwise the result is that of
    ''' CalcolaScadenzeStandard with messages enabled.
    ''' </summary>
    Public Overridable Function ApriScadenze() As Boolean
        Dim dtbScadenza As New DataTable
        Try
            Dim nRow As Integer
            If NTSCInt(dttEt.Rows(0)("et_codpaga")) = 0 Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128669122852656250, "Inserire il codice pagamento prima di modificare le rate delle scadenze.")))
                ' Dates are set to DBNull rather than to a date value, so the slot reads as empty.
                For nRow = 1 To 8
                    dttEt.Rows(0)("et_tippaga_" & nRow) = 0
                    dttEt.Rows(0)("et_datsca_" & nRow) = System.DBNull.Value
                    dttEt.Rows(0)("et_impsca_" & nRow) = 0
                Next
                Return False
            End If
            ' ValCodiceDb fills dtbScadenza with the TABTPBF rows that match the document type,
            ' and an empty result means the code was not found.
            oCldGsre.ValCodiceDb(NTSCInt(dttEt.Rows(0)("et_tipobf")).ToString, strDittaCorrente, "TABTPBF", "N", "", dtbScadenza)
            If dtbScadenza.Rows.Count = 0 Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128669125857031250, "Il codice Tipo Bolla/Fattura inserito non è valido.")))
                For nRow = 1 To 8
                    dttEt.Rows(0)("et_tippaga_" & nRow) = 0
                    dttEt.Rows(0)("et_datsca_" & nRow) = System.DBNull.Value
                    dttEt.Rows(0)("et_impsca_" & nRow) = 0
                Next
                Return False
            End If
            ' The table serves here only to test that the code exists, so it is emptied before the
            ' schedule is calculated.
            dtbScadenza.Clear()
            If Not CalcolaScadenzeStandard() Then
                Return False
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        Finally
            dtbScadenza.Clear()
        End Try
    End Function

    ''' <summary>
    ''' With bVisMessageSaldo0 set to False a caller recalculates silently: a zero remainder returns
    ''' True, and an instalment count outside 1 to 8 no longer aborts. False means the user was
    ''' warned and the slots were cleared or replaced.
    ''' </summary>
    Public Overridable Function CalcolaScadenzeStandard(Optional ByVal bVisMessageSaldo0 As Boolean = True) As Boolean
        Dim nRow As Integer, nNumRate As Integer
        Dim nNumRateScad(60) As Integer
        Dim ParCalcScad As New CLELBMENU.ParamCalcScad
        Dim strAddMsg As String = ""
        Dim dtbScadenza As New DataTable
        Dim mCurRow As DataRow
        Dim strDescr As String
        Dim dTotFat, dIva As Decimal
        Try
            dIva = 0
            mCurRow = dttEt.Rows(0)
            ' This is the amount still to pay. For example, et_totdoc 1000 and et_pagato2 200,
            ' with all other terms 0, give 800.
            dTotFat = NTSCDec(mCurRow("et_totdoc")) - NTSCDec(mCurRow("et_abbuono")) - NTSCDec(mCurRow("et_pagato2")) - NTSCDec(mCurRow("et_resto")) - NTSCDec(mCurRow("et_totomag"))

            ' Only an exact zero takes this branch.
            If dTotFat = 0 Then
                For nRow = 1 To 8
                    dttEt.Rows(0)("et_tippaga_" & nRow) = 0
                    dttEt.Rows(0)("et_datsca_" & nRow) = System.DBNull.Value
                    dttEt.Rows(0)("et_impsca_" & nRow) = 0
                Next
                If bVisMessageSaldo0 Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128669130316250000, "La modifica delle rate di scadenza è consentita solo documenti dove la rimanenza a pagare è maggiore di zero.")))
                    Return False
                End If
                Return True
            End If
            ' The reference date for the schedule is passed to the calculation as a short-date
            ' string.
            strDescr = NTSCDate(dttEt.Rows(0)("et_datcom")).ToShortDateString
            oCldGsre.ValCodiceDb(NTSCStr(dttEt.Rows(0)("et_codpaga")), strDittaCorrente, "TABPAGA", "N", "", dtbScadenza)
            If dtbScadenza.Rows.Count > 0 Then
                ' For payment terms whose tb_decpaga is 4, the filled-in et_datapag replaces
                ' et_datcom as the reference date.
                If NTSCInt(dtbScadenza.Rows(0)("tb_decpaga")) = 4 And NTSCStr(dttEt.Rows(0)("et_datapag")).Trim <> "" Then
                    strDescr = NTSCDate(dttEt.Rows(0)("et_datapag")).ToShortDateString()
                End If
            End If

            dtbScadenza.Clear()
            ' The tax total is summed over the header's eight tax slots.
            For nRow = 1 To 8
                dIva += NTSCDec(dttEt.Rows(0).Item("et_imposta_" & nRow.ToString))
            Next
            ParCalcScad.nCodpaga = NTSCInt(dttEt.Rows(0)("et_codpaga"))
            ParCalcScad.strDatrif = strDescr
            ParCalcScad.dTotfat = dTotFat
            ParCalcScad.dTotfatval = 0
            ParCalcScad.dIva = dIva 'Solo se siamo in divisa non origine????
            ParCalcScad.dIvaval = 0
            ' The expenses are the sum of four header charges, and every currency-value field is
            ' passed as 0.
            ParCalcScad.dSpese = NTSCDec(mCurRow("et_speacc")) + NTSCDec(mCurRow("et_speinc")) + NTSCDec(mCurRow("et_bolli")) + NTSCDec(mCurRow("et_speimb"))
            ParCalcScad.dSpeseval = 0

            'gestione splitPayment, verifico se la causale impostata sul documento è di splitPayment, in caso affermativo bisogna scorporare l'IVA ricalcolo lo scadenzario
            If oCldGsre.CheckCausaleSplitPaymentFromTpbf(strDittaCorrente, NTSCInt(mCurRow("et_tipobf"))) Then
                With ParCalcScad
                    .dTotfat = .dTotfat - ParCalcScad.dIva
                    dTotFat = dTotFat - ParCalcScad.dIva
                    ParCalcScad.dIva = 0
                End With
            End If

            ' The call returns the number of instalments and fills strDatsca, dImpsca and
            ' nNumRateScad, which the loops below read from index 1. strAddMsg may come back
            ' holding an extra message.
            nNumRate = oCleComm.CalcolaScad(strDittaCorrente, ParCalcScad.nCodpaga, ParCalcScad.strDatrif, ParCalcScad.dTotfat, _
                                                  ParCalcScad.dTotfatval, ParCalcScad.dIva, ParCalcScad.dIvaval, ParCalcScad.dSpese, ParCalcScad.dSpeseval, _
                                                  ParCalcScad.strDatsca, ParCalcScad.dImpsca, ParCalcScad.dImpscaval, nNumRateScad, strAddMsg, 0, _
                                                  NTSCInt(dttEt.Rows(0)("et_conto")))

            If strAddMsg <> "" Then Me.ThrowRemoteEvent(New NTSEventArgs("", strAddMsg))

            ' Without messages, an out-of-range count falls through: a count of 0 writes no slots,
            ' and a higher count is cut off at the eighth slot.
            If nNumRate < 1 Or nNumRate > 8 Then
                If bVisMessageSaldo0 Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128669136551718750, "E' possibile modificare pagamenti con al massimo 8 rate.")))
                    For nRow = 1 To 8
                        dttEt.Rows(0)("et_tippaga_" & nRow) = 0
                        dttEt.Rows(0)("et_datsca_" & nRow) = System.DBNull.Value
                        dttEt.Rows(0)("et_impsca_" & nRow) = 0
                    Next
                    Return False
                End If
            End If

            ' An existing or manually modified schedule is kept unless its total no longer
            ' matches. A new, untouched document has its slots always rewritten from the fresh
            ' schedule.
            If bModifCastScad = True Or bNew = False Then
                ' The stored instalments are summed and rounded to the decimals from
                ' oCldGsre.TrovaNdec(0) before the comparison. For example, a remainder of 800
                ' against 300+300+150=750 triggers recalculation, while an equal total leaves the
                ' slots untouched.
                If dTotFat <> ArrDbl(NTSCDec(mCurRow("et_impsca_1")) + _
                                     NTSCDec(mCurRow("et_impsca_2")) + _
                                     NTSCDec(mCurRow("et_impsca_3")) + _
                                     NTSCDec(mCurRow("et_impsca_4")) + _
                                     NTSCDec(mCurRow("et_impsca_5")) + _
                                     NTSCDec(mCurRow("et_impsca_6")) + _
                                     NTSCDec(mCurRow("et_impsca_7")) + _
                                     NTSCDec(mCurRow("et_impsca_8")), oCldGsre.TrovaNdec(0)) Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128674924592656250, "L'importo precedentemente ripartito sulle rate di scadenza è modificato pertanto le rate verranno ricalcolate.")))
                    ' With the flag cleared, a later call on a new document takes the
                    ' fresh-schedule branch.
                    bModifCastScad = False
                    For nRow = 1 To 8
                        dttEt.Rows(0)("et_tippaga_" & nRow) = 0
                        dttEt.Rows(0)("et_datsca_" & nRow) = System.DBNull.Value
                        dttEt.Rows(0)("et_impsca_" & nRow) = 0
                    Next
                    ' The old slots are blanked first, so a schedule with fewer instalments leaves
                    ' no stale values in the higher slots.
                    For nRow = 1 To nNumRate
                        dttEt.Rows(0)("et_tippaga_" & nRow) = nNumRateScad(nRow)
                        dttEt.Rows(0)("et_datsca_" & nRow) = ParCalcScad.strDatsca(nRow)
                        dttEt.Rows(0)("et_impsca_" & nRow) = ParCalcScad.dImpsca(nRow)
                        If nRow = 8 Then Exit For
                    Next
                    ' False is returned even though the slots now hold the recalculated schedule.
                    Return False
                End If
            Else
                For nRow = 1 To 8
                    dttEt.Rows(0)("et_tippaga_" & nRow) = 0
                    dttEt.Rows(0)("et_datsca_" & nRow) = System.DBNull.Value
                    dttEt.Rows(0)("et_impsca_" & nRow) = 0
                Next
                For nRow = 1 To nNumRate
                    dttEt.Rows(0)("et_tippaga_" & nRow) = nNumRateScad(nRow)
                    dttEt.Rows(0)("et_datsca_" & nRow) = ParCalcScad.strDatsca(nRow)
                    dttEt.Rows(0)("et_impsca_" & nRow) = ParCalcScad.dImpsca(nRow)
                    If nRow = 8 Then Exit For
                Next
            End If
            ' This point is reached either with the stored slots untouched because their total
            ' matched, or with a fresh schedule written.
            mCurRow = Nothing
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        Finally
            ' The lookup table is emptied on every exit path, early returns included.
            dtbScadenza.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Both ByRef tables are replaced with empty copies of dttEc's schema. Rows of type 'O' go into
    ''' dttOmaggi and rows of type 'S' into dttSconti, and any other type goes to neither. ImportRow
    ''' copies both the values and the row state.
    ''' </summary>
    Public Overridable Function CompilaDatatable(ByRef dttOmaggi As DataTable, ByRef dttSconti As DataTable) As Boolean
        Try
            Dim rowO As DataRow, rowS As DataRow
            Dim i As Integer

            ' Clone copies the columns and constraints but no rows, so each output starts empty
            ' and the rename below affects only dttSconti.
            dttOmaggi = dttEc.Clone
            dttSconti = dttEc.Clone

            ' verifico le righe di omaggio presenti in EC
            Dim SubrowsO() As DataRow = dttEC.Select("ec_tiporiga = 'O'")
            For i = 0 To SubrowsO.Length - 1
                rowO = SubrowsO(i)
                dttOmaggi.ImportRow(rowO)
            Next

            ' verifico le righe di sconto presenti in EC
            Dim subrowsS() As DataRow = dttEC.Select("ec_tiporiga = 'S'")
            For i = 0 To subrowsS.Length - 1
                rowS = subrowsS(i)
                dttSconti.ImportRow(rowS)

            Next

            ' rinomino la colonna Descr poichè è data uguale sia alla descrizione che agli sconti, e genera un'eccezione all'interno
            ' del report
            dttSconti.Columns("ec_descr").ColumnName = "ec_descr1"
            ' If an exception is not rethrown, the function returns False and the ByRef tables may
            ' be only partly filled.
            CompilaDataTable = True
            Exit Function

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        End Try
    End Function

    ''' <summary>
    ''' The series lookup is keyed on the company, the header's et_tipork and strNomePc.
    ''' oCldGsre.GetSerie fills dttSerie, and its result is returned unchanged.
    ''' </summary>
    Public Overridable Function GetSerie(ByRef dttSerie As DataTable) As Boolean
        Try
            If Not oCldGsre.GetSerie(strDittaCorrente, NTSCStr(dttEt.Rows(0).Item("et_tipork")), strNomePc, dttSerie) Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        End Try
    End Function

    ''' <summary>
    ''' The customer account is taken from the first row of dttClie, so an empty dttClie raises an
    ''' exception that the catch block handles.
    ''' </summary>
    Public Overridable Function AggiornaDataDatiClie() As Boolean
        Try
            If Not oCldGsre.AggiornaDataDatiClie(strDittaCorrente, NTSCInt(dttClie.Rows(0)("an_conto"))) Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        End Try
    End Function

End Class
