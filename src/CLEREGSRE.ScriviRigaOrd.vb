' Copies one order line (dtrMovord) into the document body table dttCorp as a new row, with its
' quantity, packages, causals, warehouses, VAT code and price taken from the order line and from
' header row 0 of dttEt. ScriviRigaOrd works out the quantities and the evasion flag, and rejects
' an order line that already has a body row. It then appends an empty row, which
' ScriviRigaOrd_InsertInto fills. ScriviRigaOrd_SalvaRiga splits that row per size and saves each
' piece through RecordSalva, and if an exception occurs the appended row is marked deleted.
' AggRifKit then relinks kit rows in dttEc by body line number.
Imports SytaVan.CLN__STD

Partial Public Class CLEREGSRE
    Inherits CLERECORE


''' <summary>
''' Returns True both when the row is written and when the line is skipped through the ErroreRiga
''' label. It returns False when unit conversion fails, when the order line is already in the body,
''' when a sub-step fails, or after an error reported as a remote event.
''' </summary>
Public Overridable Function ScriviRigaOrd(ByVal strTipoOrdine As String, ByRef dttCorp As DataTable, ByRef dtrMovord As DataRow, ByRef dtrMovordTc As DataRow(), _
                ByVal dSc1 As Decimal, ByVal dSc2 As Decimal, ByVal dScPag As Decimal, ByVal dQuaDaEva As Decimal, ByVal strFlevasDaeva As String, ByVal bTuttoIlResiduo As Boolean, _
                ByVal nCodeseOrd As Integer, ByRef dtrSelord As DataRow, ByVal lRifRigaT As Integer) As Boolean
    ' Header document type, distinct from the strTipoOrdine parameter, which is only passed on to
    ' ScriviRigaOrd_SalvaRiga.
    Dim strTipoOrd As String = dttEt.Rows(0).Item("et_tipork").ToString
    Dim dQuantOrd As Decimal
    Dim dColliOrd As Decimal
    Dim dQuantEva As Decimal

    Dim nCau1 As Integer
    Dim nCau2 As Integer
    Dim nMag1 As Integer
    Dim nMag2 As Integer
    Dim ncodiva As Integer


    Dim dPrezzo As Decimal '(righe su ordini)
    Dim strMsgWarning As String = ""
    Dim strFlevas As String


    Dim bInsertDone As Boolean = False
    Dim bTcRecordAdded As Boolean = False

    Try

        With dtrMovord
                dQuantEva = dQuaDaEva
            'Se la qta da evadere non è spovalorizzata allora prendo quella indicata
            If (dQuantEva > 0 OrElse bTuttoIlResiduo OrElse strFlevasDaeva = "S") = False Then GoTo ErroreRiga
            ' Lines with mo_flevapre = "S" take the same skip path.
            If Not (.Item("mo_flevapre").ToString = "S") Then

                '**************  DATI DELL'ORDINE *****************
                nMag1 = NTSCInt(dttEt.Rows(0).Item("et_magaz"))
                nMag2 = NTSCInt(dttEt.Rows(0).Item("et_magaz2"))

                nCau1 = NTSCInt(dttEt.Rows(0).Item("et_causale"))
                ' The second causal is tb_causec of the header causal table, or 0 when that table
                ' has no rows.
                If dttTabucamTesta.Rows.Count > 0 Then
                    nCau2 = NTSCInt(dttTabucamTesta.Rows(0).Item("tb_causec"))
                Else : nCau2 = 0
                End If
                ' Full residue is the ordered quantity minus the evaded quantity, and for header
                ' type "W" also minus mo_quapre. For example, with mo_quant 10, mo_quaeva 3 and
                ' mo_quapre 2, type "W" gives 5 and any other type gives 7. Packages follow the
                ' same rule and the flag is forced to "S".
                If bTuttoIlResiduo Then
                    If strTipoOrd = "W" Then
                        dQuantOrd = NTSCDec(.Item("mo_quant")) - NTSCDec(.Item("mo_quaeva")) - NTSCDec(.Item("mo_quapre"))
                        dColliOrd = NTSCDec(.Item("mo_colli")) - NTSCDec(.Item("mo_coleva")) - NTSCDec(.Item("mo_colpre"))
                    Else
                        dQuantOrd = NTSCDec(.Item("mo_quant")) - NTSCDec(.Item("mo_quaeva"))
                        dColliOrd = NTSCDec(.Item("mo_colli")) - NTSCDec(.Item("mo_coleva"))
                    End If
                    strFlevas = "S"
                Else
                    ' For a partial evasion the requested quantity is used as is. Packages stay 0
                    ' only when the line has no packages and both units of measure match;
                    ' otherwise ConvQuantUM derives dColliOrd from the quantity and the line's
                    ' measures.
                    dQuantOrd = dQuantEva
                    If NTSCDec(.Item("mo_colli")) = 0 And .Item("mo_ump").ToString = .Item("mo_unmis").ToString Then
                        dColliOrd = 0
                    Else
                        ' Converto quant in ump per bollettare colli
                        If Not DirectCast(oCleComm, CLELBMENU).ConvQuantUM(strDittaCorrente, .Item("mo_codart").ToString, .Item("mo_ump").ToString, _
                            dQuantOrd, NTSCDec(.Item("mo_misura1")), NTSCDec(.Item("mo_misura2")), NTSCDec(.Item("mo_misura3")), _
                             .Item("mo_unmis").ToString, dColliOrd, strMsgWarning, 3, ".", ".", -1, ".", -1, ".", ".") Then
                            ' A conversion failure raises any warning as a remote event and
                            ' returns False before any row is added.
                            If strMsgWarning <> "" Then ThrowRemoteEvent(New NTSEventArgs("", strMsgWarning))
                            ScriviRigaOrd = False
                            Exit Function
                        End If
                    End If
                    strFlevas = strFlevasDaeva
                End If
                ' With bModifColliSuQuant set, packages are recomputed from the quantity whenever
                ' the two units differ and mo_unmis is not blank, overriding the residue figure
                ' from the branch above.
                If bModifColliSuQuant Then
                    If .Item("mo_ump").ToString <> .Item("mo_unmis").ToString And .Item("mo_unmis").ToString <> " " Then
                        If Not DirectCast(oCleComm, CLELBMENU).ConvQuantUM(strDittaCorrente, .Item("mo_codart").ToString, .Item("mo_ump").ToString, _
                                                dQuantOrd, NTSCDec(.Item("mo_misura1")), NTSCDec(.Item("mo_misura2")), NTSCDec(.Item("mo_misura3")), _
                                                 .Item("mo_unmis").ToString, dColliOrd, strMsgWarning, 3, ".", ".", -1, ".", -1, ".", ".") Then
                            If strMsgWarning <> "" Then ThrowRemoteEvent(New NTSEventArgs("", strMsgWarning))
                            ScriviRigaOrd = False
                            Exit Function
                        End If
                    End If
                End If

                ' VAT choice: when the header's et_codese equals nCodeseOrd, the order line's code
                ' is used. When the order has one above 0 and the header has 0, the article's
                ' ar_codiva is used (for example nCodeseOrd 5 and et_codese 0). Otherwise the
                ' header's et_codese is used.
                If NTSCInt(dttEt.Rows(0).Item("et_codese")) = nCodeseOrd Then
                    ncodiva = NTSCInt(.Item("mo_codiva"))
                ElseIf nCodeseOrd > 0 And NTSCInt(dttEt.Rows(0).Item("et_codese")) = 0 Then 'il documento eredita l'aliquota
                    ncodiva = NTSCInt(.Item("ar_codiva"))
                Else
                    ncodiva = NTSCInt(dttEt.Rows(0).Item("et_codese"))
                End If

                dPrezzo = NTSCDec(.Item("mo_prezzo"))

            Else
                GoTo ErroreRiga
            End If
        End With


        'inserisco qta scaricata da ordini tc
        If bConsMultiEvasRigheOrdNote AndAlso NTSCStr(dtrMovord.Item("mo_tipork")) = "R" Then
            With dtrMovord
                If dttCorp.Select(" ec_ortipo = " & CStrSQL(.Item("mo_tipork")) & _
                                          " AND ec_oranno = " & .Item("mo_anno").ToString & _
                                          " AND ec_orserie = " & CStrSQL(.Item("mo_serie")) & _
                                          " AND ec_ornum = " & .Item("mo_numord").ToString & _
                                          " AND ec_orriga = " & .Item("mo_riga").ToString & _
                                          " AND ec_salcon = 'S'").Length > 0 Then
                    strFlevas = "C"
                End If
            End With
        End If
        If dtrMovord.Item("mo_flkit").ToString = "A" OrElse dtrMovord.Item("mo_flkit").ToString = "S" Then
            bKitDaOrdini = True
        End If

        ' In every other case, any body row with the same order type, year, series, number and
        ' line makes the call return False without adding a row.
        If Not (bConsMultiEvasRigheOrdNote AndAlso NTSCStr(dtrMovord.Item("mo_tipork")) = "R") Then
            With dtrMovord
                If dttCorp.Select(" ec_ortipo = " & CStrSQL(.Item("mo_tipork")) & _
                                          " AND ec_oranno = " & .Item("mo_anno").ToString & _
                                          " AND ec_orserie = " & CStrSQL(.Item("mo_serie")) & _
                                          " AND ec_ornum = " & .Item("mo_numord").ToString & _
                                          " AND ec_orriga = " & .Item("mo_riga").ToString).Length > 0 Then
                    Return False
                End If
            End With
        End If

        ' This flag is set before the row exists and is not reset in this method.
        bInImportRigheOrd = True
        ' ScriviRigaOrd_InsertInto fills the last row of the table, so this append must come right
        ' before it. bInsertDone lets the Catch block remove the row.
        dttCorp.Rows.Add(dttCorp.NewRow)
        bInsertDone = True
        If Not ScriviRigaOrd_InsertInto(dttCorp, dtrMovord, lRifRigaT, strFlevas, nCau1, nCau2, nMag1, nMag2, ncodiva, dColliOrd, dQuantOrd, dPrezzo) Then Return False


        ' When this returns False it has already deleted the rows it tried to save, and the early
        ' Return leaves the Catch block untouched.
        If Not ScriviRigaOrd_SalvaRiga(strTipoOrdine, dtrMovord, dttCorp, dtrMovordTc, bTcRecordAdded, bTuttoIlResiduo, dtrSelord) Then Return False

        ' Cleared on success, after which execution falls through to the ErroreRiga label and
        ' returns True.
        bInsertDone = False
ErroreRiga:
        Return True
    Catch ex As Exception
        ' Exceptions from the sub-steps arrive here wrapped as NTSException, and the last body row
        ' is marked deleted.
        If bInsertDone Then dttCorp.Rows(dttCorp.Rows.Count - 1).Delete()
        ' GestErrorCallThrow chooses between rethrowing and raising a remote event; the event path
        ' ends at Return False.
        If GestErrorCallThrow() Then
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        Else
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End If
    End Try
    Return False
End Function

''' <summary>
''' Fills the last row of dttCorpo, so the caller must append it first. lRifRigaT is not read here,
''' and any error is rethrown as NTSException.
''' </summary>
Public Overridable Function ScriviRigaOrd_InsertInto( _
        ByRef dttCorpo As DataTable, ByRef dtrMovord As DataRow, ByVal lRifRigaT As Integer, ByVal strFlevas As String, ByVal nCau1 As Integer, ByVal nCau2 As Integer, ByVal nMag1 As Integer, ByVal nMag2 As Integer, ByVal ncodiva As Integer _
         , ByVal dColli As Decimal, ByVal dQuant As Decimal, ByVal dPrezzo As Decimal) As Boolean
    Try
        Dim dtrCorp As DataRow

        dtrCorp = dttCorpo.Rows(dttCorpo.Rows.Count - 1)
        dtrCorp("codditt") = "."
        dtrCorp("codditt") = strDittaCorrente
        dtrCorp("ec_causale") = nCau1
        dtrCorp("ec_causale2") = nCau2
        dtrCorp("ec_magaz") = nMag1
        dtrCorp("ec_magaz2") = nMag2

        With dtrMovord
            dtrCorp("ec_codart") = .Item("mo_codart").ToString
            dtrCorp("ec_fase") = NTSCInt(.Item("mo_fase"))
            dtrCorp("ec_descr") = .Item("mo_descr")
            dtrCorp("ec_desint") = .Item("mo_desint")
            dtrCorp("ec_codiva") = ncodiva
            dtrCorp("ec_controp") = .Item("mo_controp")
            dtrCorp("ec_codtpro") = .Item("mo_codtpro")
            dtrCorp("ec_note") = .Item("mo_note")

            'stasino -> se lascio vuoto il già evaso si cancella
            'altrimenti uso il valore del ordine
            dtrCorp("ec_stasino") = IIf(dQuant = 0 And (strFlevas = "S" And NTSCDec(.Item("mo_quant")) <> 0), "N", .Item("mo_stasino"))

            dtrCorp("ec_flkit") = .Item("mo_flkit") '5.0.12.0
            ' Kit parent rows (flag A or S) store their own order line number, and other rows
            ' store mo_ktriga. AggRifKit later remaps these order line numbers to body line
            ' numbers.
            dtrCorp("ec_ktriga") = NTSCInt(IIf(.Item("mo_flkit").ToString = "A" Or .Item("mo_flkit").ToString = "S", .Item("mo_riga"), .Item("mo_ktriga")))

            ' The serial number is copied only when it is not a single blank.
            If NTSCStr(.Item("mo_matric")) <> " " Then dtrCorp("ec_matric") = .Item("mo_matric")
            dtrCorp("ec_commeca") = .Item("mo_commeca") 'cm_codice
            dtrCorp("ec_codcfam") = .Item("mo_codcfam") 'cf_codice
            dtrCorp("ec_codcena") = .Item("mo_codcena") 'ce_codice

            dtrCorp("ec_commeca") = .Item("mo_commeca") 'mr_commessa
            dtrCorp("ec_subcommeca") = .Item("mo_subcommeca") 'mr_lotto
            dtrCorp("ec_coddivi") = .Item("mo_coddivi")
            dtrCorp("ec_codcfam") = .Item("mo_codcfam")

            dtrCorp("ec_lotto") = .Item("mo_lotto")
            dtrCorp("ec_ubicaz") = .Item("mo_ubicaz")

            dtrCorp("ec_misura1") = NTSCDec(.Item("mo_misura1"))
            dtrCorp("ec_misura2") = NTSCDec(.Item("mo_misura2"))
            dtrCorp("ec_misura3") = NTSCDec(.Item("mo_misura3")) '5.0.5.9 

            dtrCorp("ec_unmis") = NTSCStr(.Item("mo_unmis"))
            dtrCorp("ec_colli") = dColli
            dtrCorp("ec_quant") = dQuant     'La quantità che ho scaricato            
            dtrCorp("ec_flprznet") = .Item("mo_flprznet")
            dtrCorp("ec_umprz") = .Item("mo_umprz")

            ' When price recalculation is on and the row already holds a nonzero ec_prezzo, all
            ' three price fields are left unchanged. Otherwise they come from the order and from
            ' dPrezzo.
            If nRicalcPrezziOrd <> 0 And NTSCDec(dtrCorp("ec_prezzo")) <> 0 Then
            Else
                dtrCorp("ec_preziva") = NTSCDec(.Item("mo_preziva"))
                dtrCorp("ec_prezzo") = dPrezzo
                dtrCorp("ec_prelist") = NTSCDec(.Item("mo_prelist"))
            End If
            dtrCorp("ec_scont1") = NTSCDec(.Item("mo_scont1"))
            dtrCorp("ec_scont2") = NTSCDec(.Item("mo_scont2"))
            dtrCorp("ec_scont3") = NTSCDec(.Item("mo_scont3"))
            dtrCorp("ec_scont4") = NTSCDec(.Item("mo_scont4"))
            dtrCorp("ec_scont5") = NTSCDec(.Item("mo_scont5"))
            dtrCorp("ec_scont6") = NTSCDec(.Item("mo_scont6"))
            dtrCorp("ec_scontv") = NTSCDec(.Item("mo_scontv"))

            ' Net-price lines zero the six percentage discounts, while ec_scontv keeps the order's
            ' value.
            If .Item("mo_flprznet").ToString = "S" Then
                dtrCorp("ec_scont1") = 0
                dtrCorp("ec_scont2") = 0
                dtrCorp("ec_scont3") = 0
                dtrCorp("ec_scont4") = 0
                dtrCorp("ec_scont5") = 0
                dtrCorp("ec_scont6") = 0
            End If

            dtrCorp("ec_flstat") = .Item("mo_ricimp")

            dtrCorp("ec_provv") = .Item("mo_provv")
            dtrCorp("ec_provv2") = .Item("mo_provv2")
            dtrCorp("ec_codclie") = .Item("mo_codclie")

            ' Both the start and end dates take the header's et_datcom.
            dtrCorp("ec_datini") = dttEt.Rows(0).Item("et_datcom")
            dtrCorp("ec_datfin") = dttEt.Rows(0).Item("et_datcom")

            ' This order key (type, year, series, number, line) is what the duplicate checks in
            ' ScriviRigaOrd and the kit matching in AggRifKit select on.
            dtrCorp("ec_ortipo") = .Item("mo_tipork")
            dtrCorp("ec_oranno") = .Item("mo_anno")
            dtrCorp("ec_orserie") = .Item("mo_serie")
            dtrCorp("ec_ornum") = .Item("mo_numord")
            dtrCorp("ec_orriga") = .Item("mo_riga")
            dtrCorp("ec_salcon") = strFlevas
            dtrCorp("xxo_orultagg") = .Item("mo_ultagg")

            dtrCorp("ec_tctaglia") = .Item("mo_tctaglia")
            dtrCorp("ec_tcindtagl") = .Item("mo_tcindtagl")
        End With

        Return True
    Catch ex As Exception
        Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
    End Try
End Function
''' <summary>
''' Splits the row into one row per size that has a quantity, then saves each of those rows through
''' RecordSalva. On save failure, all of those rows are deleted.
''' </summary>
Public Overridable Function ScriviRigaOrd_SalvaRiga(ByVal strTipoOrdine As String, ByVal dtrMovord As DataRow, ByRef dttCorp As DataTable _
        , ByRef dtrMovordTc() As DataRow, ByRef bAddedTc As Boolean, ByVal bTuttoIlResiduo As Boolean, ByRef dtrSelord As DataRow) As Boolean
    Dim dQuantDaScaricare As Decimal
    Dim dtblValTab3 As New DataTable
    Dim dtblAnag As New DataTable

    Dim bRes As Boolean
    Dim nPrimaRiga As Integer


    'Scarico le quantità trasferite dagli ordini
    'Carico le quantità di carico                
    bRes = True  'Primo record
    Try
        ' This is the row ScriviRigaOrd_InsertInto just filled; every row from here to the end of
        ' the table is saved, or deleted on failure.
        nPrimaRiga = dttCorp.Rows.Count - 1

        ' Sizes are handled only when order size rows are passed, and only the first one is read.
        ' The article's ar_codtagl selects the TABTAGL entry whose tb_dest columns give the size
        ' labels.
        If dtrMovordTc.Length > 0 Then
            With dtrMovordTc(0)
                ValidaCodiceArticolo(NTSCStr(dtrMovord("mo_codart")), "", dtblAnag)

                oCldGsre.ValCodiceDb(NTSCStr(dtblAnag.Rows(0).Item("ar_codtagl")), strDittaCorrente, "TABTAGL", "N", "", dtblValTab3, "", "", "")
                Dim nTmp As Integer
                ' The 24 size slots are addressed by the strSuffisso00 suffix. A partial evasion
                ' reads tt_quadaeva from the selection row, while the full residue is mo_quant
                ' minus mo_quaeva of that size.
                For nTmp = 1 To 24
                    If Not bTuttoIlResiduo Then
                        dQuantDaScaricare = NTSCDec(dtrSelord("tt_quadaeva" & strSuffisso00(nTmp)))
                    Else
                        dQuantDaScaricare = NTSCDec(dtrMovordTc(0)("mo_quant" & strSuffisso00(nTmp))) - NTSCDec(dtrMovordTc(0)("mo_quaeva" & strSuffisso00(nTmp)))
                    End If

                    If dQuantDaScaricare > 0 Then
                        If Not bRes Then
                            dttCorp.Rows.Add()
                            dttCorp.Rows(dttCorp.Rows.Count - 1).ItemArray = dttCorp.Rows(dttCorp.Rows.Count - 2).ItemArray
                            dttCorp.Rows(dttCorp.Rows.Count - 1)("ec_riga") = NTSCInt(dttCorp.Rows(dttCorp.Rows.Count - 2)("ec_riga")) + 1
                        End If
                        With dttCorp.Rows(dttCorp.Rows.Count - 1)
                            .Item("ec_tcindtagl") = NTSCInt(dtblAnag.Rows(0).Item("ar_codtagl"))

                            ' Sizes with zero quantity are skipped; if every size is zero, the row
                            ' keeps the quantity set by ScriviRigaOrd_InsertInto.
                            .Item("ec_tctaglia") = dtblValTab3.Rows(0).Item("tb_dest" & strSuffisso00(nTmp))

                            .Item("ec_quant") = dQuantDaScaricare
                        End With
                        bRes = False 'gestire tra una riga tcN e un altra con residui
                    End If

                Next

            End With
        End If

        Dim nUltimaRiga As Integer = dttCorp.Rows.Count - 1
        Dim nRiga As Integer
        Dim nDel As Integer
        For nRiga = nPrimaRiga To nUltimaRiga
            ' Each row is saved in order. The first failure deletes every row of this call,
            ' walking backwards from the last, and returns False.
            If Not RecordSalva(nRiga, False, Nothing) Then
                For nDel = nUltimaRiga To nPrimaRiga Step -1
                    dttCorp.Rows(nDel).Delete()
                Next
                Return False
            End If
        Next
        Return True
    Catch ex As Exception
        Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
    End Try
End Function


''' <summary>
''' Rewrites ec_ktriga of kit component rows in dttEc so that it holds the body ec_riga of their kit
''' parent row from the same order. It then clears ec_ktriga on the parents, and errors follow the
''' same throw-or-event rule as ScriviRigaOrd.
''' </summary>
Public Overridable Function AggRifKit(ByVal strTipork As String) As Boolean
    Dim dtrOrd As DataRow()
    Dim dtrTemp As DataRow()
    Dim nRec As Integer
    Try
        With dttEc
            ' AND binds tighter than OR in the filter, so this selects every 'T' row and only
            ' those 'B' rows with an order number above 0.
            dtrOrd = .Select("ec_flkit = 'T' OR ec_flkit = 'B' AND ec_ornum > 0")

            For nRec = 0 To dtrOrd.Length - 1
                dtrTemp = .Select("(ec_flkit = 'A' OR ec_flkit = 'S')  AND ec_ktriga = " & dtrOrd(nRec).Item("ec_ktriga").ToString _
                & " AND ec_ortipo = " & CStrSQL(dtrOrd(nRec).Item("ec_ortipo")) & " AND ec_oranno = " & dtrOrd(nRec).Item("ec_oranno").ToString _
                & " AND ec_orserie = " & CStrSQL(dtrOrd(nRec).Item("ec_orserie")) & " AND ec_ornum = " & dtrOrd(nRec).Item("ec_ornum").ToString)
                If dtrTemp.Length > 0 Then
                    dtrOrd(nRec).Item("ec_ktriga") = dtrTemp(0).Item("ec_riga")
                End If
            Next

            ' This must run after the loop, because the matching above reads the parents'
            ' ec_ktriga.
            dtrOrd = .Select("ec_flkit = 'S' OR ec_flkit = 'A'")
            For nRec = 0 To dtrOrd.Length - 1
                dtrOrd(nRec).Item("ec_ktriga") = 0
            Next
        End With
        Return True
    Catch ex As Exception
        ' On the remote-event path no value is returned, so the function yields False.
        If GestErrorCallThrow() Then
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        Else
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End If
    End Try
End Function


End Class
