' Applies a scanned barcode to an in-memory table of customer order lines, and looks up order
' headers that still have something to fulfil. ImpeProcessBarcode turns the barcode into an
' article and a quantity. It then walks that article's lines in date order, adding the quantity to
' the amount being fulfilled (sale) or taking it back off (return), and carries any excess onto
' the next line. The line last touched is handed back through dtrTrow, and each edited row is
' committed with AcceptChanges. Both methods rely on state shared across the partial class, such
' as the company code, the operation type and the first row of dttEt. Problems are reported
' through ThrowRemoteEvent, and exceptions are rethrown only when GestErrorCallThrow asks for it.
Imports SytaVan.CLN__STD

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    ''' <summary>
    ''' Returns True when there is nothing to do, as well as on success: a blank barcode, no open
    ''' lines in a sale, or nothing left to take back in a return. Returns False when the barcode or
    ''' its article is unknown, or no line has room for the scanned size. dttRighe is changed in
    ''' place.
    ''' </summary>
    Public Overridable Function ImpeProcessBarcode(ByVal strBarcode As String, ByRef dttRighe As DataTable, ByRef dtrTrow As DataRow) As Boolean

        Dim dttBarcode As New DataTable
        Dim dttArticoli As New DataTable
        Dim dttTagli As New DataTable
        ' Quantity of the scanned item in the article's main unit; inside the loops it becomes the
        ' part still to be placed.
        Dim nqtaScarico As Decimal = 0
        Dim nQtaEva As Decimal
        Dim strMess As String = ""
        Dim strUnMisBarcode As String
        ' Amount already being fulfilled on the chosen line, for the whole line or for one size
        ' column, before this scan is added.
        Dim nQtaRigaATagliaPuntata As Decimal
        Dim dtrRows() As DataRow
        ' Size position from 1 to 24 matched in the size table; 0 selects the whole-line columns
        ' instead of a size column.
        Dim nTaglia As Integer
        Dim nRow As Integer
        Dim i As Integer

        Try

            'Non gestisco il caso del barcode vuoto
            If strBarcode.Trim = "" Then
                ImpeProcessBarcode = True
                Exit Function
            End If

            ' Only the first returned row is used from here on; its bc_codart, bc_quant, bc_unmis
            ' and bc_tagl drive everything below.
            oCldGsre.ValCodiceDb(strBarcode, strDittaCorrente, "BARCODE", "S", "", dttBarcode, "", "", "")
            If dttBarcode.Rows.Count = 0 Then
                Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128712513094062500, "Nessun articolo associato al codice a barre: '|" & strBarcode & "|'")))
                ImpeProcessBarcode = False
                Exit Function
            End If

            ValidaCodiceArticolo(dttBarcode.Rows(0).Item("bc_codart").ToString, "", dttArticoli)
            If dttArticoli.Rows.Count = 0 Then
                Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128712514952343750, "Articolo '|" & dttBarcode.Rows(0).Item("bc_codart").ToString & "|' associato al codice a barre: '|" & strBarcode & "|' inesistente")))
                ImpeProcessBarcode = False
                Exit Function
            End If

            'Setto la quantità nella griglia master
            If bBarcodeConQta = True Then
                ' When barcodes carry their own quantity, or the quantity override flag is set,
                ' bc_quant is taken as stored and no unit check is made.
                nqtaScarico = NTSCDec(dttBarcode.Rows(0).Item("bc_quant"))
            ElseIf bBarcodeDerogaQta = True Then
                nqtaScarico = NTSCDec(dttBarcode.Rows(0).Item("bc_quant"))
            Else
                strUnMisBarcode = NTSCStr(dttBarcode.Rows(0).Item("bc_unmis"))

                'se l'unità di misura presa dal barcode non è una di quelle previste per l'articolo non faccio il caricamento
                If strUnMisBarcode <> NTSCStr(dttArticoli.Rows(0).Item("ar_unmis")) And
                        strUnMisBarcode <> NTSCStr(dttArticoli.Rows(0).Item("ar_unmis2")) And
                        strUnMisBarcode <> NTSCStr(dttArticoli.Rows(0).Item("ar_confez2")) And
                        strUnMisBarcode <> NTSCStr(dttArticoli.Rows(0).Item("ar_um4")) Then
                    ' An unknown unit is not an error: the scan proceeds in the main unit after
                    ' the warning.
                    Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128712517279375000, "L'unità di misura associata al codice a barre '|" & strBarcode & "|' non è una di quelle consentite per l'articolo. Verrà utilizzata l'Unità di misura principale.")))
                    strUnMisBarcode = NTSCStr(dttArticoli.Rows(0).Item("ar_unmis"))
                End If

                'Converto le quantità nell'unità di misura di riferimento
                If strUnMisBarcode = NTSCStr(dttArticoli.Rows(0).Item("ar_unmis")) Then
                    ' One scan in the main unit counts as exactly one unit.
                    nqtaScarico = 1
                Else
                    ' Converts one unit of the barcode's unit into the main unit and writes the
                    ' result into nqtaScarico; a conversion message is shown, but processing
                    ' continues with whatever quantity came back.
                    Call oCleComm.ConvQuantUMP(strDittaCorrente, NTSCStr(dttBarcode.Rows(0).Item("bc_codart")), strUnMisBarcode, 1, 1, 1, 1, nqtaScarico, False, strMess, 3, ".", ".", -1, ".", -1, ".", ".")
                    If Not strMess = "" Then
                        Call ThrowRemoteEvent(New NTSEventArgs("", strMess))
                    End If
                End If
            End If

            ' Operation type 1 adds the scanned quantity to the lines and type 2 removes it; any
            ' other value edits nothing and returns True.
            If nHlbcTipoOperaz = 1 Then
                'registrazzione vendita

                Do
                    'prendo tutti gli impegni clienti da evadere con l'articolo scansionato e ordino in modo crescente per data consegna
                    dtrRows = dttRighe.Select("xx_quadaeva < xx_qtares AND mo_codart = " & CStrSQL(NTSCStr(dttBarcode.Rows(0).Item("bc_codart"))) & " AND xx_comanda IS NULL",
                                                       IIf(bHlbcBarcodeEvadiPerDataCons, "mo_datcons", "xx_datord").ToString & " asc, xx_flevasdaeva desc, mo_riga ASC")
                    ' The filter above keeps only lines below xx_qtares with no xx_comanda value,
                    ' so a line filled to xx_qtares in an earlier pass drops out and the next line
                    ' in date order comes first.
                    dtrTrow = Nothing
                    If dtrRows.Length = 0 Then
                        Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129598605285156250, "Non sono presenti righe d'ordine per l'articolo selezionato")))
                        ImpeProcessBarcode = True
                        Exit Function
                    Else
                        If NTSCStr(dttBarcode.Rows(0).Item("bc_tagl")).Trim = "" Then
                            ' Without a size, the first line in sort order is taken.
                            dtrTrow = dtrRows(0)
                            nQtaRigaATagliaPuntata = NTSCDec(dtrTrow.Item("xx_quadaeva"))
                        Else
                            ' The article's size table maps positions 1 to 24 to size codes; the
                            ' position whose tb_dest column equals bc_tagl selects the size
                            ' columns used below.
                            oCldGsre.ValCodiceDb(NTSCStr(dttArticoli.Rows(0).Item("ar_codtagl")), strDittaCorrente, "TABTAGL", "N", "", dttTagli, "", "", "")
                            For i = 1 To 24
                                If NTSCStr(dttTagli.Rows(0).Item("tb_dest" & strSuffisso00(i))) = NTSCStr(dttBarcode.Rows(0).Item("bc_tagl")) Then
                                    nTaglia = i
                                    Exit For
                                End If
                            Next
                            For nRow2 As Integer = 0 To dtrRows.Length - 1
                                ' A line qualifies for the size only if ordered minus already
                                ' fulfilled minus currently being fulfilled is still positive for
                                ' that size.
                                If NTSCDec(dtrRows(nRow2).Item("mo_quant" & strSuffisso00(nTaglia))) -
                                   NTSCDec(dtrRows(nRow2).Item("mo_quaeva" & strSuffisso00(nTaglia))) -
                                   NTSCDec(dtrRows(nRow2).Item("xx_quadaeva" & strSuffisso00(nTaglia))) > 0 Then
                                    dtrTrow = dtrRows(nRow2)
                                    nQtaRigaATagliaPuntata = NTSCDec(dtrTrow.Item("xx_quadaeva" & strSuffisso00(nTaglia)))
                                    Exit For
                                End If
                            Next
                        End If
                        If dtrTrow Is Nothing Then
                            Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129610918375371250, "Non esistono altri impegni clienti con l'articolo '|" & NTSCStr(dttArticoli.Rows(0).Item("ar_codart")) & "|' da evadere")))
                            Return False
                        Else
                            ' If the new total stays below xx_qtares, or the line has the fixed
                            ' order date tested here, the whole scan goes on this line and the
                            ' loop ends.
                            If (nQtaRigaATagliaPuntata + nqtaScarico) < NTSCDec(dtrTrow.Item("xx_qtares")) Or NTSCDate(dtrTrow.Item("xx_datord")) = NTSCDate(IntSetDate("31/12/2099")) Then
                                If nTaglia = 0 Then
                                    dtrTrow("xx_quadaeva") = nQtaRigaATagliaPuntata + nqtaScarico
                                Else
                                    dtrTrow("xx_quadaeva" & strSuffisso00(nTaglia)) = nQtaRigaATagliaPuntata + nqtaScarico
                                End If
                                ' AcceptChanges commits the edit in the table, so the row is no
                                ' longer marked as modified.
                                dtrTrow.AcceptChanges()
                                Exit Do
                            Else
                                ' Example: xx_qtares 10, already 8, scan 5. Because 13 is not
                                ' below 10, the line is set to 10 and flagged S, and 5 - (10 - 8)
                                ' = 3 is carried to the next pass.
                                If nTaglia = 0 Then
                                    dtrTrow("xx_quadaeva") = NTSCDec(dtrTrow.Item("xx_qtares"))
                                Else
                                    dtrTrow("xx_quadaeva" & strSuffisso00(nTaglia)) = NTSCDec(dtrTrow.Item("xx_qtares"))
                                End If
                                dtrTrow.Item("xx_flevasdaeva") = "S"
                                dtrTrow.AcceptChanges()
                                ' The remainder is rounded to three decimals; zero or less means
                                ' the scan is used up and the loop ends.
                                If ArrDbl(nqtaScarico - (NTSCDec(dtrTrow.Item("xx_qtares")) - nQtaRigaATagliaPuntata), 3) > 0 Then
                                    nqtaScarico = ArrDbl(nqtaScarico - (NTSCDec(dtrTrow.Item("xx_qtares")) - nQtaRigaATagliaPuntata), 3)
                                Else
                                    Exit Do
                                End If
                            End If
                        End If
                    End If
                Loop
            ElseIf nHlbcTipoOperaz = 2 Then
                'registrazione reso
                Do
                    'prendo tutti gli impegni clienti
                    dtrRows = dttRighe.Select("mo_codart = " & CStrSQL(NTSCStr(dttBarcode.Rows(0).Item("bc_codart"))),
                                                        IIf(bHlbcBarcodeEvadiPerDataCons, "mo_datcons", "xx_datord").ToString & " desc, xx_flevasdaeva asc, mo_riga ASC")
                    ' Lines come latest date first, so a return undoes the most recent fulfilment
                    ' first. The filter ignores fill level, so the checks below skip lines that
                    ' are already at zero.
                    nRow = 0
                    dtrTrow = Nothing
                    If dtrRows.Length > 0 Then
                        nQtaEva = 0
                        If NTSCStr(dttBarcode.Rows(0).Item("bc_tagl")).Trim = "" Then
                            ' Takes the first line in this order that still has a positive amount
                            ' being fulfilled.
                            Do While nRow <> dtrRows.Length
                                If NTSCDec(dtrRows(nRow).Item("xx_quadaeva")) > 0 Then
                                    dtrTrow = dtrRows(nRow)
                                    nQtaEva = NTSCDec(dtrRows(nRow).Item("xx_quadaeva"))
                                    Exit Do
                                End If
                                nRow += 1
                            Loop
                        Else
                            ' Same size lookup as in the sale branch; the matched position picks
                            ' which xx_quadaeva column is reduced.
                            oCldGsre.ValCodiceDb(NTSCStr(dttArticoli.Rows(0).Item("ar_codtagl")), strDittaCorrente, "TABTAGL", "N", "", dttTagli, "", "", "")
                            For i = 1 To 24
                                If NTSCStr(dttTagli.Rows(0).Item("tb_dest" & strSuffisso00(i))) = NTSCStr(dttBarcode.Rows(0).Item("bc_tagl")) Then
                                    nTaglia = i
                                    Exit For
                                End If
                            Next
                            For i = 0 To dtrRows.Length - 1
                                If NTSCDec(dtrRows(i).Item("xx_quadaeva" & strSuffisso00(nTaglia))) > 0 Then
                                    dtrTrow = dtrRows(i)
                                    nQtaEva = NTSCDec(dtrTrow.Item("xx_quadaeva" & strSuffisso00(nTaglia)))
                                    Exit For
                                End If
                            Next
                        End If
                        ' Reached when no line has a positive amount; the message shows how much
                        ' of the scan could not be taken back, and True is still returned.
                        If nQtaEva = 0 Then
                            Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128740035959659000, "Non c'è niente da eliminare per l'articolo: |" & NTSCStr(dttBarcode.Rows(0).Item("bc_codart")) & "|" & vbCrLf & "Quantità ancora da eliminare: |" & nqtaScarico.ToString(oApp.FormatQta) & "|")))
                            Return True
                        Else
                            ' Example: line at 2, scan 5. The line drops to 0 and is flagged C, 3
                            ' remains, and Continue Do selects again, passing over the zeroed
                            ' line.
                            If nqtaScarico >= nQtaEva Then
                                If nTaglia = 0 Then
                                    dtrTrow("xx_quadaeva") = 0
                                Else
                                    dtrTrow("xx_quadaeva" & strSuffisso00(nTaglia)) = 0
                                End If
                                dtrTrow.Item("xx_flevasdaeva") = "C"
                                dtrTrow.AcceptChanges()
                                nqtaScarico = ArrDbl(nqtaScarico - nQtaEva, 3)
                                If nqtaScarico > 0 Then Continue Do
                            Else
                                ' A scan smaller than the line's amount is simply subtracted,
                                ' leaving the line partly fulfilled.
                                If nTaglia = 0 Then
                                    dtrTrow("xx_quadaeva") = NTSCDec(dtrTrow.Item("xx_quadaeva")) - nqtaScarico
                                Else
                                    dtrTrow("xx_quadaeva" & strSuffisso00(nTaglia)) = NTSCDec(dtrTrow.Item("xx_quadaeva" & strSuffisso00(nTaglia))) - nqtaScarico
                                End If
                                dtrTrow.Item("xx_flevasdaeva") = "C"
                                dtrTrow.AcceptChanges()
                            End If
                        End If
                    Else
                        Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128740035976195000, "Non c'è niente da eliminare per l'articolo: |" & NTSCStr(dttBarcode.Rows(0).Item("bc_codart")) & "|" & vbCrLf & "Quantità ancora da eliminare: |" & nqtaScarico.ToString(oApp.FormatQta) & "|")))
                        Return True
                    End If
                    ' Ends the return loop after one pass unless the Continue Do above found a
                    ' remainder above zero.
                    Exit Do
                Loop
            End If

            Return True
        Catch ex As Exception
            ' Depending on GestErrorCallThrow, the error is rethrown to the caller as
            ' NTSException, or raised as an event and False is returned.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
                Return False
            End If
        End Try

    End Function

    ''' <summary>
    ''' Fills dttZoom through the data layer with order headers for the account in the first row of
    ''' dttEt, so dttEt must hold at least one row. The bSoloRigheAttive flag is passed as True only
    ''' when strTipo is O and et_tipork is R.
    ''' </summary>
    Public Overridable Function CercaTestateDaEvadere(ByRef dttZoom As DataTable) As Boolean
        Dim bSoloRigheAttive As Boolean

        Try
            bSoloRigheAttive = False

            If strTipo = "O" And NTSCStr(dttEt.Rows(0).Item("et_tipork")) = "R" Then
                bSoloRigheAttive = True
            End If

            ' A False from the data layer is passed straight back without raising a message here.
            If Not oCldGsre.CercaTestateDaEvadere(strDittaCorrente, NTSCInt(dttEt.Rows(0).Item("et_conto")), bSoloRigheAttive, dttZoom) Then Return False

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
                Return False
            End If
        End Try
    End Function

End Class
