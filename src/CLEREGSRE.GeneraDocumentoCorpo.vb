' Turns one source row into a new body line of the temporary document table, copying almost every
' column through ColonnaElaborata with the same index i and structure table dttStruct. While it
' does so it also fills side tables: quote references go to dttPrev, a serial or lot row goes to
' dttMovMatr, and, when bModTCO is set, a size-detail row goes to dttECTC. The flag bDocu decides
' whether the document-only columns are copied, and strTipo "D" or "O" adds a final raw copy of
' the structure columns. It returns True when the line is added or deliberately skipped, and False
' when the size-table lookup fails. Errors are either rethrown or raised as a remote event,
' depending on GestErrorCallThrow.
#Region "Imports"
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLDOCGEN
Imports SytaVan.CLEW_GSC
Imports SytaVan.CLEMGDOCU
Imports SytaVan.CLECONAI
Imports SytaVan.CLE_GIOB
Imports SytaVan.BE_Controll
#End Region

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    '---------------------------------------------------------------------------------------
    ' Procedure : GeneraDocumento_AggiungiRigaCorpo
    ' DateTime  : 16/11/2009 10.26
    ' Purpose   : 21/12/2005  11.40 da CLEMGDOCU.GeneraDocumento_AggiungiRigaCorpo  (uguale meno dei field per la chiave del doc)
    '---------------------------------------------------------------------------------------
    '
    Public Overridable Function GeneraDocumento_AggiungiRigaCorpo(ByVal dtrEc As DataRow, ByVal i As Integer, ByVal bDocu As Boolean, ByVal dttEcTmp As DataTable, ByVal dttPrev As DataTable, ByVal dttECTC As DataTable, ByVal dttMovMatr As DataTable, ByVal dttStruct As DataTable) As Boolean

        ' Filled by ValCodiceDb with the TABTAGL record of the row's size index; only its first
        ' row is read.
        Dim dttTagl As New DataTable
        ' Receives the converted ec_ultagg so that it can be tested against the sentinel date
        ' before it is written.
        Dim dValue As Date
        Dim a_RigaTCO() As DataRow
        Dim k As Integer
        Dim ex As Exception
        Dim dtrMovMatr As DataRow
        Dim dtrEctcTC As DataRow

        Try
            'le righe descrittive di subtotale non vengono riportate nel corpo
            If NTSCStr(dtrEc("ec_codart")) = "D" And NTSCDec(dtrEc("ec_quant")) = 0 And _
                    NTSCStr(dtrEc("ec_descr")) = oApp.Tr(Me, 129409557185005150, "Subtotale") Then
                ' Subtotal description rows are those with article code "D", zero quantity and the
                ' translated "Subtotale" text. They return True without adding a row to any table,
                ' so the caller treats them as handled rather than failed.
                GeneraDocumento_AggiungiRigaCorpo = True
                Exit Function
            End If


            ' The new row is always the last one, and every later reference to dttEcTmp.Rows(Count
            ' - 1) depends on nothing else being appended to dttEcTmp before this method ends.
            dttEcTmp.Rows.Add()
            With dttEcTmp.Rows(dttEcTmp.Rows.Count - 1)

                ' The final value written is strDittaCorrente, because the second assignment
                ' overwrites the first.
                .Item("codditt") = "."
                .Item("codditt") = strDittaCorrente

                .Item("ec_magaz") = ColonnaElaborata(dtrEc, "ec_magaz", i, dttStruct)
                .Item("ec_magaz2") = ColonnaElaborata(dtrEc, "ec_magaz2", i, dttStruct)
                ' With bDocu the causal columns are copied. Otherwise the delivery date is copied,
                ' but only when dttEc has an ec_datcons column, so the assignment cannot fail on a
                ' table without it.
                If bDocu Then
                    .Item("ec_causale") = ColonnaElaborata(dtrEc, "ec_causale", i, dttStruct)
                    .Item("ec_causale2") = ColonnaElaborata(dtrEc, "ec_causale2", i, dttStruct)
                Else
                    If dttEc.Columns.Contains("ec_datcons") Then
                        .Item("ec_datcons") = ColonnaElaborata(dtrEc, "ec_datcons", i, dttStruct)
                    End If
                End If
                .Item("ec_matric") = ColonnaElaborata(dtrEc, "ec_matric", i, dttStruct)
                .Item("ec_codart") = ColonnaElaborata(dtrEc, "ec_codart", i, dttStruct)
                .Item("ec_riga") = ColonnaElaborata(dtrEc, "ec_riga", i, dttStruct)
                .Item("ec_unmis") = ColonnaElaborata(dtrEc, "ec_unmis", i, dttStruct)
                .Item("ec_descr") = ColonnaElaborata(dtrEc, "ec_descr", i, dttStruct)
                .Item("ec_colli") = ColonnaElaborata(dtrEc, "ec_colli", i, dttStruct)
                .Item("ec_quant") = ColonnaElaborata(dtrEc, "ec_quant", i, dttStruct)
                .Item("ec_codtpro") = ColonnaElaborata(dtrEc, "ec_codtpro", i, dttStruct)
                .Item("ec_prezzo") = ColonnaElaborata(dtrEc, "ec_prezzo", i, dttStruct)
                .Item("ec_scont1") = ColonnaElaborata(dtrEc, "ec_scont1", i, dttStruct)
                .Item("ec_scont2") = ColonnaElaborata(dtrEc, "ec_scont2", i, dttStruct)
                .Item("ec_scont3") = ColonnaElaborata(dtrEc, "ec_scont3", i, dttStruct)
                .Item("ec_codiva") = ColonnaElaborata(dtrEc, "ec_codiva", i, dttStruct)
                .Item("ec_preziva") = ColonnaElaborata(dtrEc, "ec_preziva", i, dttStruct)
                .Item("ec_controp") = ColonnaElaborata(dtrEc, "ec_controp", i, dttStruct)
                .Item("ec_provv") = ColonnaElaborata(dtrEc, "ec_provv", i, dttStruct)

                ' A non-blank ec_flstat takes priority over ec_ricimp. For example, an ec_flstat
                ' of "S" puts the processed ec_flstat value into ec_ricimp, while a blank or
                ' spaces-only ec_flstat copies ec_ricimp as it is.
                If NTSCStr(dtrEc("ec_flstat")).Trim = "" Then
                    .Item("ec_ricimp") = ColonnaElaborata(dtrEc, "ec_ricimp", i, dttStruct)
                Else
                    .Item("ec_ricimp") = ColonnaElaborata(dtrEc, "ec_flstat", i, dttStruct)
                End If

                ' Origin type "Q" sends year, series and number to a new dttPrev row as anno,
                ' serie and num, and leaves the origin columns of the body line unset. Any other
                ' type copies the origin and ec_salcon columns only in bDocu mode.
                If NTSCStr(dtrEc("ec_ortipo")) = "Q" Then
                    'riferimento a preventivo
                    dttPrev.Rows.Add()
                    dttPrev.Rows(dttPrev.Rows.Count - 1).Item("anno") = ColonnaElaborata(dtrEc, "ec_oranno", i, dttStruct)
                    dttPrev.Rows(dttPrev.Rows.Count - 1).Item("serie") = ColonnaElaborata(dtrEc, "ec_orserie", i, dttStruct)
                    dttPrev.Rows(dttPrev.Rows.Count - 1).Item("num") = ColonnaElaborata(dtrEc, "ec_ornum", i, dttStruct)
                Else
                    If bDocu Then
                        If Not (NTSCStr(dtrEc("ec_ortipo")) = "Q") Then
                            .Item("ec_ortipo") = ColonnaElaborata(dtrEc, "ec_ortipo", i, dttStruct)
                            .Item("ec_oranno") = ColonnaElaborata(dtrEc, "ec_oranno", i, dttStruct)
                            .Item("ec_orserie") = ColonnaElaborata(dtrEc, "ec_orserie", i, dttStruct)
                            .Item("ec_ornum") = ColonnaElaborata(dtrEc, "ec_ornum", i, dttStruct)


                            .Item("ec_orriga") = ColonnaElaborata(dtrEc, "ec_orriga", i, dttStruct)
                            .Item("ec_salcon") = ColonnaElaborata(dtrEc, "ec_salcon", i, dttStruct)

                        End If
                    End If
                End If

                ' From here on the columns are copied in both modes, except the bDocu-guarded
                ' groups for statistical, order and undelivered-quantity data.
                .Item("ec_stasino") = ColonnaElaborata(dtrEc, "ec_stasino", i, dttStruct)
                .Item("ec_prelist") = ColonnaElaborata(dtrEc, "ec_prelist", i, dttStruct)
                If bDocu Then
                    .Item("ec_codnomc") = ColonnaElaborata(dtrEc, "ec_codnomc", i, dttStruct)       'NOM. COMB.
                    .Item("ec_massakg") = ColonnaElaborata(dtrEc, "ec_massakg", i, dttStruct)   'kg
                    .Item("ec_massaum2") = ColonnaElaborata(dtrEc, "ec_massaum2", i, dttStruct)
                    .Item("ec_valstat") = ColonnaElaborata(dtrEc, "ec_valstat", i, dttStruct)
                    .Item("ec_proorig") = ColonnaElaborata(dtrEc, "ec_proorig", i, dttStruct)
                End If
                .Item("ec_provv2") = ColonnaElaborata(dtrEc, "ec_provv2", i, dttStruct)
                If bDocu Then .Item("ec_percvst") = ColonnaElaborata(dtrEc, "ec_percvst", i, dttStruct)
                .Item("ec_codcfam") = ColonnaElaborata(dtrEc, "ec_codcfam", i, dttStruct)
                .Item("ec_commeca") = ColonnaElaborata(dtrEc, "ec_commeca", i, dttStruct)
                .Item("ec_subcommeca") = ColonnaElaborata(dtrEc, "ec_subcommeca", i, dttStruct)
                .Item("ec_valore") = ColonnaElaborata(dtrEc, "ec_valore", i, dttStruct)
                If bDocu Then
                    .Item("ec_qtadisimp") = ColonnaElaborata(dtrEc, "ec_qtadisimp", i, dttStruct)
                    .Item("ec_coldisimp") = ColonnaElaborata(dtrEc, "ec_coldisimp", i, dttStruct)
                    .Item("ec_valdisimp") = ColonnaElaborata(dtrEc, "ec_valdisimp", i, dttStruct)

                    .Item("ec_actipo") = ColonnaElaborata(dtrEc, "ec_actipo", i, dttStruct)
                    .Item("ec_acanno") = ColonnaElaborata(dtrEc, "ec_acanno", i, dttStruct)
                    .Item("ec_acserie") = ColonnaElaborata(dtrEc, "ec_acserie", i, dttStruct)
                    .Item("ec_acnum") = ColonnaElaborata(dtrEc, "ec_acnum", i, dttStruct)
                End If
                .Item("ec_lotto") = ColonnaElaborata(dtrEc, "ec_lotto", i, dttStruct)
                .Item("ec_contocontr") = ColonnaElaborata(dtrEc, "ec_contocontr", i, dttStruct)
                .Item("ec_codcena") = ColonnaElaborata(dtrEc, "ec_codcena", i, dttStruct)
                .Item("ec_desint") = ColonnaElaborata(dtrEc, "ec_desint", i, dttStruct)
                .Item("ec_vprovv") = ColonnaElaborata(dtrEc, "ec_vprovv", i, dttStruct)
                .Item("ec_vprovv2") = ColonnaElaborata(dtrEc, "ec_vprovv2", i, dttStruct)
                .Item("ec_ump") = ColonnaElaborata(dtrEc, "ec_ump", i, dttStruct)
                .Item("ec_note") = ColonnaElaborata(dtrEc, "ec_note", i, dttStruct)
                .Item("ec_codclie") = ColonnaElaborata(dtrEc, "ec_codclie", i, dttStruct)


                .Item("ec_misura1") = ColonnaElaborata(dtrEc, "ec_misura1", i, dttStruct)
                .Item("ec_misura2") = ColonnaElaborata(dtrEc, "ec_misura2", i, dttStruct)
                .Item("ec_misura3") = ColonnaElaborata(dtrEc, "ec_misura3", i, dttStruct)
                .Item("ec_perqta") = ColonnaElaborata(dtrEc, "ec_perqta", i, dttStruct)
                .Item("ec_flkit") = ColonnaElaborata(dtrEc, "ec_flkit", i, dttStruct)
                .Item("ec_ktriga") = ColonnaElaborata(dtrEc, "ec_ktriga", i, dttStruct)
                .Item("ec_datini") = ColonnaElaborata(dtrEc, "ec_datini", i, dttStruct)
                .Item("ec_datfin") = ColonnaElaborata(dtrEc, "ec_datfin", i, dttStruct)
                .Item("ec_scont4") = ColonnaElaborata(dtrEc, "ec_scont4", i, dttStruct)
                .Item("ec_scont5") = ColonnaElaborata(dtrEc, "ec_scont5", i, dttStruct)
                .Item("ec_scont6") = ColonnaElaborata(dtrEc, "ec_scont6", i, dttStruct)
                .Item("ec_flprznet") = ColonnaElaborata(dtrEc, "ec_flprznet", i, dttStruct)
                .Item("ec_umprz") = ColonnaElaborata(dtrEc, "ec_umprz", i, dttStruct)
                .Item("ec_qtap") = ColonnaElaborata(dtrEc, "ec_qtap", i, dttStruct)
                .Item("ec_przp") = ColonnaElaborata(dtrEc, "ec_przp", i, dttStruct)
                .Item("ec_przpiva") = ColonnaElaborata(dtrEc, "ec_przpiva", i, dttStruct)
                .Item("ec_fase") = ColonnaElaborata(dtrEc, "ec_fase", i, dttStruct)
                .Item("ec_ubicaz") = ColonnaElaborata(dtrEc, "ec_ubicaz", i, dttStruct)

                .Item("ec_tctaglia") = ColonnaElaborata(dtrEc, "ec_tctaglia", i, dttStruct)

                .Item("ec_tcindtagl") = ColonnaElaborata(dtrEc, "ec_tcindtagl", i, dttStruct)
                .Item("ec_coddivi") = ColonnaElaborata(dtrEc, "ec_coddivi", i, dttStruct)
                .Item("ec_scontp") = ColonnaElaborata(dtrEc, "ec_scontp", i, dttStruct)
                .Item("ec_scontv") = ColonnaElaborata(dtrEc, "ec_scontv", i, dttStruct)

                .Item("ec_codrepc") = ColonnaElaborata(dtrEc, "ec_codrepc", i, dttStruct)

                .Item("ec_opnome") = ColonnaElaborata(dtrEc, "ec_opnome", i, dttStruct)
                ' The processed operator name is kept unless a non-blank strOperatore is set and
                ' bCambioOperatoreAncheSuRighe asks for it to be applied to the lines too, in
                ' which case strOperatore replaces it.
                If strOperatore.Trim <> "" And bCambioOperatoreAncheSuRighe Then
                    .Item("ec_opnome") = strOperatore
                End If

                .Item("ec_codrepr1") = ColonnaElaborata(dtrEc, "ec_codrepr1", i, dttStruct)
                .Item("ec_codrepr2") = ColonnaElaborata(dtrEc, "ec_codrepr2", i, dttStruct)
                .Item("ec_codrepr3") = ColonnaElaborata(dtrEc, "ec_codrepr3", i, dttStruct)
                .Item("ec_codrepr4") = ColonnaElaborata(dtrEc, "ec_codrepr4", i, dttStruct)
                .Item("ec_codrepr5") = ColonnaElaborata(dtrEc, "ec_codrepr5", i, dttStruct)
                .Item("ec_codrepr6") = ColonnaElaborata(dtrEc, "ec_codrepr6", i, dttStruct)
                .Item("ec_codrepr1out") = ColonnaElaborata(dtrEc, "ec_codrepr1out", i, dttStruct)
                .Item("ec_codrepr2out") = ColonnaElaborata(dtrEc, "ec_codrepr2out", i, dttStruct)
                .Item("ec_codrepr3out") = ColonnaElaborata(dtrEc, "ec_codrepr3out", i, dttStruct)
                .Item("ec_codrepr4out") = ColonnaElaborata(dtrEc, "ec_codrepr4out", i, dttStruct)
                .Item("ec_codrepr5out") = ColonnaElaborata(dtrEc, "ec_codrepr5out", i, dttStruct)
                .Item("ec_codrepr6out") = ColonnaElaborata(dtrEc, "ec_codrepr6out", i, dttStruct)
                .Item("ec_tiporiga") = ColonnaElaborata(dtrEc, "ec_tiporiga", i, dttStruct)
                .Item("ec_flprzmod") = ColonnaElaborata(dtrEc, "ec_flprzmod", i, dttStruct)

                .Item("ec_flsc1mod") = ColonnaElaborata(dtrEc, "ec_flsc1mod", i, dttStruct)
                .Item("ec_flsc2mod") = ColonnaElaborata(dtrEc, "ec_flsc2mod", i, dttStruct)
                .Item("ec_flsc3mod") = ColonnaElaborata(dtrEc, "ec_flsc3mod", i, dttStruct)
                .Item("ec_flsc4mod") = ColonnaElaborata(dtrEc, "ec_flsc4mod", i, dttStruct)
                .Item("ec_flsc5mod") = ColonnaElaborata(dtrEc, "ec_flsc5mod", i, dttStruct)
                .Item("ec_flsc6mod") = ColonnaElaborata(dtrEc, "ec_flsc6mod", i, dttStruct)
                .Item("ec_flprov1mod") = ColonnaElaborata(dtrEc, "ec_flprov1mod", i, dttStruct)
                .Item("ec_flprov2mod") = ColonnaElaborata(dtrEc, "ec_flprov2mod", i, dttStruct)
                .Item("ec_scpercdiff") = ColonnaElaborata(dtrEc, "ec_scpercdiff", i, dttStruct)
                .Item("ec_prov1percdiff") = ColonnaElaborata(dtrEc, "ec_prov1percdiff", i, dttStruct)
                .Item("ec_prov2percdiff") = ColonnaElaborata(dtrEc, "ec_prov2percdiff", i, dttStruct)
                ' NTSCDate is expected to yield the sentinel date literal tested below when there
                ' is no usable date. In that case ec_ultagg is not written and the new row keeps
                ' its default.
                dValue = NTSCDate(ColonnaElaborata(dtrEc, "ec_ultagg", i, dttStruct))
                If dValue <> #1/1/1900# Then
                    .Item("ec_ultagg") = dValue
                End If
                'se documento o ordine riporto anche le colonne della struttura
                If strTipo = "D" Or strTipo = "O" Then

                    ' Commits any pending changes in dttStruct before its column list is walked.
                    dttStruct.AcceptChanges()
                    ' For documents and orders, each dttStruct column whose name does not start
                    ' with "xxo_" and which also exists in dttEcTmp is copied straight from dtrEc.
                    ' This overwrites any processed value set above for the same column. For
                    ' example, a structure column ec_note replaces the ColonnaElaborata result
                    ' with dtrEc's raw ec_note.
                    For k = 0 To dttStruct.Columns.Count - 1

                        ' The empty Then branches act as skips: "xxo_" columns and columns that
                        ' are not in dttEcTmp are left alone.
                        If dttStruct.Columns(k).ColumnName.StartsWith("xxo_") Then
                        Else
                            If Not dttEcTmp.Columns.Contains(dttStruct.Columns(k).ColumnName) Then
                            Else
                                dttEcTmp.Rows(dttEcTmp.Rows.Count - 1).Item(dttStruct.Columns(k).ColumnName) = dtrEc.Item(dttStruct.Columns(k).ColumnName)
                            End If

                        End If

                    Next

                End If

            End With


            'raggruppato per matr.partita?
            If NTSCStr(dtrEc("ec_nmatric")).Trim <> "" Then
                ' A non-blank ec_nmatric means the line is grouped by serial or lot number, so one
                ' movement row is added for it.
                dttMovMatr.Rows.Add()
                ' The row edited is the one at the last index of oCleBoll.dttMOVMATR. It is the
                ' row just added only when dttMovMatr and that table are the same.
                dtrMovMatr = dttMovMatr.Rows(oCleBoll.dttMOVMATR.Rows.Count - 1)
                ' The key fields come from the last row of oCleBoll.dttEC, not from dttEcTmp, so
                ' that row must already be the document line this serial belongs to.
                dtrMovMatr("mma_tipork") = oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1)("ec_tipork")
                'serie rif
                dtrMovMatr("mma_serie") = oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1)("ec_serie")
                dtrMovMatr("mma_numdoc") = oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1)("ec_numdoc")
                dtrMovMatr("mma_anno") = oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1)("ec_anno")
                dtrMovMatr("mma_riga") = oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1)("ec_riga")
                ' Each grouped line gets a single serial sub-row numbered 1, which carries the
                ' whole line quantity and an empty note.
                dtrMovMatr("mma_rigaa") = 1
                dtrMovMatr("mma_quant") = dtrEc("ec_quant")
                dtrMovMatr("mma_matric") = dtrEc("ec_nmatric")
                dtrMovMatr("mma_note") = ""
                ' Releases the local reference only; the row stays in the table.
                dtrMovMatr = Nothing

            End If

            ' The size-detail work runs only when bModTCO is on and the source row has a non-blank
            ' size code.
            If bModTCO Then
                'solo se taglia
                If NTSCStr(dtrEc("ec_tctaglia")).Trim <> "" Then
                    'inserisco la riga di dettaglio taglie se non c'e' ancora
                    a_RigaTCO = dttECTC.Select("ec_riga =  " & NTSCInt(dttEcTmp.Rows(dttEcTmp.Rows.Count - 1).Item("ec_riga")))
                    ' When there is no detail row yet, one is created with the document key and
                    ' line number of the new body row. The Select is then repeated so that
                    ' a_RigaTCO(0) points at the new row.
                    If a_RigaTCO.Length = 0 Then
                        dttECTC.Rows.Add()
                        dtrEctcTC = dttECTC.Rows(dttECTC.Rows.Count - 1)
                        dtrEctcTC("ec_tipork") = dttEcTmp.Rows(dttEcTmp.Rows.Count - 1)("ec_tipork")
                        dtrEctcTC("ec_serie") = dttEcTmp.Rows(dttEcTmp.Rows.Count - 1)("ec_serie")
                        dtrEctcTC("ec_numdoc") = dttEcTmp.Rows(dttEcTmp.Rows.Count - 1)("ec_numdoc")
                        dtrEctcTC("ec_anno") = dttEcTmp.Rows(dttEcTmp.Rows.Count - 1)("ec_anno")
                        dtrEctcTC("ec_riga") = dttEcTmp.Rows(dttEcTmp.Rows.Count - 1)("ec_riga")
                        dtrEctcTC = Nothing
                        a_RigaTCO = dttECTC.Select("ec_riga =  " & NTSCInt(dttEcTmp.Rows(dttEcTmp.Rows.Count - 1).Item("ec_riga")))
                    End If

                    ' The size index in ec_tcindtagl is looked up in TABTAGL for the current
                    ' company. On failure the method returns False, but the body line, and any
                    ' dttPrev, movement or detail row already added, stay in their tables.
                    If Not oCldGsre.ValCodiceDb(NTSCStr(dtrEc.Item("ec_tcindtagl")), strDittaCorrente, "TABTAGL", _
                                          "N", "", dttTagl, "", "", "") Then
                        Return False
                    End If
                    ' Slots 01 to 24 are scanned. The slot whose tb_destNN equals ec_tctaglia
                    ' receives the line quantity, and any other slot holding a nonzero quantity is
                    ' reset to 0. For example, if ec_tctaglia matches tb_dest03 with quantity 5,
                    ' then ec_quant03 becomes 5 and an earlier ec_quant01 of 2 becomes 0.
                    For k = 1 To 24
                        If NTSCStr(dttTagl.Rows(0).Item("tb_dest" & k.ToString("00"))) = NTSCStr(dtrEc.Item("ec_tctaglia")) Then
                            a_RigaTCO(0).Item("ec_quant" & k.ToString("00")) = dtrEc.Item("ec_quant")
                        ElseIf NTSCDec(a_RigaTCO(0).Item("ec_quant" & k.ToString("00"))) <> 0 Then
                            a_RigaTCO(0).Item("ec_quant" & k.ToString("00")) = 0
                        End If
                    Next
                End If
            End If

            ' Reached only after every step succeeded, including the size lookup when it applies.
            GeneraDocumento_AggiungiRigaCorpo = True

        Catch ex
            ' GestErrorCallThrow decides how the error is reported. Either GestError's message is
            ' wrapped in an NTSException and thrown, or it is raised as a remote event. In the
            ' second case the function ends without assigning a result and so returns False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function
End Class
