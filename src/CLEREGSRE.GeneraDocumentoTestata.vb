' Completes the header row of a retail document being generated. Each header column of row 0 of
' dttEtTmp is filled from row 0 of the class-level table dttEt through ColonnaElaborata, and a few
' values are forced or defaulted along the way. The bDocu flag chooses between two layouts. When
' it is true, document-only fields such as due dates, instalment amounts and customer details are
' copied, and the retail extras go to row 0 of oCleBoll.dttETC under tm_ names. When it is false,
' those extras go into et_ columns of dttEtTmp itself. Errors are reported through GestError,
' either as an exception or as a remote event.
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_PROC
Imports System.Windows.Forms
Imports SytaVan.CLN_SQL
Imports System.Data.SqlClient
Imports SytaVan.CLN_STAMP
Imports SytaVan.CLN_STAMP_ARTICOLO
Imports SytaVan.CLN_PDC
Imports SytaVan.CLNSERVIZIO
Imports System.Math

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    ''' <summary>
    ''' Completamento della testata 
    ''' </summary>
    Public Overridable Function GeneraDocumento_CompletaTestata(ByVal dttEtTmp As System.Data.DataTable, ByVal bEsiste As Boolean, ByVal bDocu As Boolean, ByVal dttStruct As DataTable) As Boolean
        ' dtt is used only to receive the default payment setting from LeggiPers. i holds the
        ' store code taken from dttNegozio. k indexes the closing column loop.
        Dim dtt As New DataTable
        Dim i, k As Integer

        Try
            With dttEtTmp.Rows(0)
                ' dttStruct is passed ByVal, so this clone replaces only the local reference and
                ' the caller's table is not touched. The clone carries the columns dttEt has at
                ' this moment. It is handed to every ColonnaElaborata call and is walked by the
                ' column loop at the end.
                dttStruct = dttEt.Clone
                .Item("codditt") = ColonnaElaborata(dttEt.Rows(0), "codditt", 0, dttStruct)
                .Item("et_conto") = ColonnaElaborata(dttEt.Rows(0), "et_conto", 0, dttStruct)
                If bDocu Then .Item("et_dtcomiva") = ColonnaElaborata(dttEt.Rows(0), "et_dtcomiva", 0, dttStruct)
                ' The document date is taken from the source column et_datcom, not from a column
                ' named et_datdoc.
                .Item("et_datdoc") = ColonnaElaborata(dttEt.Rows(0), "et_datcom", 0, dttStruct)
                If Not bDocu Then .Item("et_datcons") = ColonnaElaborata(dttEt.Rows(0), "et_datcons", 0, dttStruct)
                If bDocu Then .Item("et_conto2") = ColonnaElaborata(dttEt.Rows(0), "et_conto2", 0, dttStruct)
                .Item("et_riferim") = ColonnaElaborata(dttEt.Rows(0), "et_riferim", 0, dttStruct)
                ' The currency code is always set to 0, whatever the source row holds.
                .Item("et_valuta") = 0
                .Item("et_tipobf") = ColonnaElaborata(dttEt.Rows(0), "et_tipobf", 0, dttStruct)
                .Item("et_codpaga") = ColonnaElaborata(dttEt.Rows(0), "et_codpaga", 0, dttStruct)
                ' A payment code that converts to 0 means none came through, so the retail default
                ' payment setting is read instead.
                If NTSCInt(.Item("et_codpaga")) = 0 Then
                    ' If the setting cannot be read, the method returns False at once with no
                    ' exception. dttEtTmp then keeps only the columns filled up to this point.
                    If Not LeggiPers("RetailDefPaga", dtt) Then
                        Return False
                    End If

                    ' The first row of dtt is expected to hold the setting in a column named val.
                    .Item("et_codpaga") = dtt.Rows(0).Item("val")

                End If


                ' When bPaga1Riba is set, the paid amount is forced to 0. ColonnaElaborata is
                ' still called for et_pagato, but its result is discarded.
                If bPaga1Riba Then
                    .Item("et_pagato") = 0
                    ColonnaElaborata(dttEt.Rows(0), "et_pagato", 0, dttStruct)
                Else
                    .Item("et_pagato") = ColonnaElaborata(dttEt.Rows(0), "et_pagato", 0, dttStruct)
                End If

                .Item("et_datapag") = ColonnaElaborata(dttEt.Rows(0), "et_datapag", 0, dttStruct)
                .Item("et_codpaga2") = ColonnaElaborata(dttEt.Rows(0), "et_codpaga2", 0, dttStruct)
                .Item("et_pagato2") = ColonnaElaborata(dttEt.Rows(0), "et_pagato2", 0, dttStruct)
                .Item("et_datapag2") = ColonnaElaborata(dttEt.Rows(0), "et_datapag2", 0, dttStruct)
                ' For documents, the test reads the raw et_pagato2 of dttEt, not the elaborated
                ' value. For example, a raw second payment of 0 clears et_codpaga2 even if
                ' ColonnaElaborata returned a non-zero code for it.
                If bDocu Then
                    If NTSCDec(dttEt.Rows(0).Item("et_pagato2")) = 0 Then
                        .Item("et_codpaga2") = 0
                    End If
                End If
                .Item("et_codagen") = ColonnaElaborata(dttEt.Rows(0), "et_codagen", 0, dttStruct)
                If bDocu Then
                    .Item("et_codrsta") = ColonnaElaborata(dttEt.Rows(0), "et_codrsta", 0, dttStruct)
                    .Item("et_codport") = ColonnaElaborata(dttEt.Rows(0), "et_codport", 0, dttStruct)
                    .Item("et_codntra") = ColonnaElaborata(dttEt.Rows(0), "et_codntra", 0, dttStruct)
                    ' Any non-zero et_codntra code marks the document with et_intra = "C". A zero
                    ' code leaves et_intra as it already was.
                    If NTSCInt(.Item("et_codntra")) <> 0 Then
                        .Item("et_intra") = "C"
                    End If

                End If
                .Item("et_listino") = ColonnaElaborata(dttEt.Rows(0), "et_listino", 0, dttStruct)
                .Item("et_controp") = ColonnaElaborata(dttEt.Rows(0), "et_controp", 0, dttStruct)
                .Item("et_scont1") = ColonnaElaborata(dttEt.Rows(0), "et_scont1", 0, dttStruct)
                .Item("et_scont2") = ColonnaElaborata(dttEt.Rows(0), "et_scont2", 0, dttStruct)
                .Item("et_scopag") = ColonnaElaborata(dttEt.Rows(0), "et_scopag", 0, dttStruct)
                .Item("et_magaz") = ColonnaElaborata(dttEt.Rows(0), "et_magaz", 0, dttStruct)
                .Item("et_magaz2") = ColonnaElaborata(dttEt.Rows(0), "et_magaz2", 0, dttStruct)
                .Item("et_bolli") = ColonnaElaborata(dttEt.Rows(0), "et_bolli", 0, dttStruct)
                .Item("et_flspinc") = ColonnaElaborata(dttEt.Rows(0), "et_flspinc", 0, dttStruct)
                .Item("et_speinc") = ColonnaElaborata(dttEt.Rows(0), "et_speinc", 0, dttStruct)
                .Item("et_speacc") = ColonnaElaborata(dttEt.Rows(0), "et_speacc", 0, dttStruct)
                .Item("et_scorpo") = ColonnaElaborata(dttEt.Rows(0), "et_scorpo", 0, dttStruct)
                .Item("et_acuradi") = ColonnaElaborata(dttEt.Rows(0), "et_acuradi", 0, dttStruct)
                .Item("et_vettor") = ColonnaElaborata(dttEt.Rows(0), "et_vettor", 0, dttStruct)
                .Item("et_aspetto") = ColonnaElaborata(dttEt.Rows(0), "et_aspetto", 0, dttStruct)
                .Item("et_totcoll") = ColonnaElaborata(dttEt.Rows(0), "et_totcoll", 0, dttStruct)
                .Item("et_caustra") = ColonnaElaborata(dttEt.Rows(0), "et_caustra", 0, dttStruct)
                .Item("et_peso") = ColonnaElaborata(dttEt.Rows(0), "et_peso", 0, dttStruct)
                .Item("et_impprov") = ColonnaElaborata(dttEt.Rows(0), "et_impprov", 0, dttStruct)
                .Item("et_totprov") = ColonnaElaborata(dttEt.Rows(0), "et_totprov", 0, dttStruct)
                .Item("et_totdoc") = ColonnaElaborata(dttEt.Rows(0), "et_totdoc", 0, dttStruct)
                .Item("et_abbuono") = ColonnaElaborata(dttEt.Rows(0), "et_abbuono", 0, dttStruct)
                .Item("et_totomag") = ColonnaElaborata(dttEt.Rows(0), "et_totomag", 0, dttStruct)
                .Item("et_annpar") = ColonnaElaborata(dttEt.Rows(0), "et_annpar", 0, dttStruct)
                .Item("et_alfpar") = ColonnaElaborata(dttEt.Rows(0), "et_alfpar", 0, dttStruct)
                .Item("et_numpar") = ColonnaElaborata(dttEt.Rows(0), "et_numpar", 0, dttStruct)
                .Item("et_porto") = ColonnaElaborata(dttEt.Rows(0), "et_porto", 0, dttStruct)
                .Item("et_codese") = ColonnaElaborata(dttEt.Rows(0), "et_codese", 0, dttStruct)
                .Item("et_coddest") = ColonnaElaborata(dttEt.Rows(0), "et_coddest", 0, dttStruct)
                If bDocu Then
                    .Item("et_proforma") = ColonnaElaborata(dttEt.Rows(0), "et_proforma", 0, dttStruct)
                End If
                .Item("et_coddest2") = ColonnaElaborata(dttEt.Rows(0), "et_coddest2", 0, dttStruct)
                .Item("et_codagen2") = ColonnaElaborata(dttEt.Rows(0), "et_codagen2", 0, dttStruct)
                .Item("et_totprov2") = ColonnaElaborata(dttEt.Rows(0), "et_totprov2", 0, dttStruct)
                .Item("et_note") = ColonnaElaborata(dttEt.Rows(0), "et_note", 0, dttStruct)
                If bDocu Then .Item("et_causale") = ColonnaElaborata(dttEt.Rows(0), "et_causale", 0, dttStruct)
                .Item("et_totlordo") = ColonnaElaborata(dttEt.Rows(0), "et_totlordo", 0, dttStruct)
                .Item("et_totmerce") = ColonnaElaborata(dttEt.Rows(0), "et_totmerce", 0, dttStruct)
                .Item("et_codcena") = ColonnaElaborata(dttEt.Rows(0), "et_codcena", 0, dttStruct)
                .Item("et_codaspe") = ColonnaElaborata(dttEt.Rows(0), "et_codaspe", 0, dttStruct)
                .Item("et_abi") = ColonnaElaborata(dttEt.Rows(0), "et_abi", 0, dttStruct)
                .Item("et_cab") = ColonnaElaborata(dttEt.Rows(0), "et_cab", 0, dttStruct)
                .Item("et_pesonetto") = ColonnaElaborata(dttEt.Rows(0), "et_pesonetto", 0, dttStruct)
                .Item("et_datpar") = ColonnaElaborata(dttEt.Rows(0), "et_datpar", 0, dttStruct)
                .Item("et_commeca") = ColonnaElaborata(dttEt.Rows(0), "et_commeca", 0, dttStruct)
                .Item("et_subcommeca") = ColonnaElaborata(dttEt.Rows(0), "et_subcommeca", 0, dttStruct)
                ' Only documents carry the eight due-date and instalment-amount pairs, _1 through
                ' _8, plus et_vistato.
                If bDocu Then
                    .Item("et_datsca_1") = ColonnaElaborata(dttEt.Rows(0), "et_datsca_1", 0, dttStruct)
                    .Item("et_datsca_2") = ColonnaElaborata(dttEt.Rows(0), "et_datsca_2", 0, dttStruct)
                    .Item("et_datsca_3") = ColonnaElaborata(dttEt.Rows(0), "et_datsca_3", 0, dttStruct)
                    .Item("et_datsca_4") = ColonnaElaborata(dttEt.Rows(0), "et_datsca_4", 0, dttStruct)
                    .Item("et_datsca_5") = ColonnaElaborata(dttEt.Rows(0), "et_datsca_5", 0, dttStruct)
                    .Item("et_datsca_6") = ColonnaElaborata(dttEt.Rows(0), "et_datsca_6", 0, dttStruct)
                    .Item("et_datsca_7") = ColonnaElaborata(dttEt.Rows(0), "et_datsca_7", 0, dttStruct)
                    .Item("et_datsca_8") = ColonnaElaborata(dttEt.Rows(0), "et_datsca_8", 0, dttStruct)
                    .Item("et_impsca_1") = ColonnaElaborata(dttEt.Rows(0), "et_impsca_1", 0, dttStruct)
                    .Item("et_impsca_2") = ColonnaElaborata(dttEt.Rows(0), "et_impsca_2", 0, dttStruct)
                    .Item("et_impsca_3") = ColonnaElaborata(dttEt.Rows(0), "et_impsca_3", 0, dttStruct)
                    .Item("et_impsca_4") = ColonnaElaborata(dttEt.Rows(0), "et_impsca_4", 0, dttStruct)
                    .Item("et_impsca_5") = ColonnaElaborata(dttEt.Rows(0), "et_impsca_5", 0, dttStruct)
                    .Item("et_impsca_6") = ColonnaElaborata(dttEt.Rows(0), "et_impsca_6", 0, dttStruct)
                    .Item("et_impsca_7") = ColonnaElaborata(dttEt.Rows(0), "et_impsca_7", 0, dttStruct)
                    .Item("et_impsca_8") = ColonnaElaborata(dttEt.Rows(0), "et_impsca_8", 0, dttStruct)
                    .Item("et_vistato") = ColonnaElaborata(dttEt.Rows(0), "et_vistato", 0, dttStruct)
                    ' et_ccambiati is set to 1. bModifCastScad is copied to oCleBoll, so the
                    ' document object works with the same flag as this class.
                    .Item("et_ccambiati") = 1
                    oCleBoll.bModifCastScad = Me.bModifCastScad
                End If
                .Item("et_banc1") = ColonnaElaborata(dttEt.Rows(0), "et_banc1", 0, dttStruct)
                .Item("et_banc2") = ColonnaElaborata(dttEt.Rows(0), "et_banc2", 0, dttStruct)
                .Item("et_ultagg") = ColonnaElaborata(dttEt.Rows(0), "et_ultagg", 0, dttStruct)
                .Item("et_vettor2") = ColonnaElaborata(dttEt.Rows(0), "et_vettor2", 0, dttStruct)
                ' Only documents copy the customer name, address and tax-code fields, the eight
                ' payment types and et_dtiniz and et_oriniz.
                If bDocu Then
                    .Item("et_andescr1") = ColonnaElaborata(dttEt.Rows(0), "et_andescr1", 0, dttStruct)
                    .Item("et_andescr2") = ColonnaElaborata(dttEt.Rows(0), "et_andescr2", 0, dttStruct)
                    .Item("et_anindir") = ColonnaElaborata(dttEt.Rows(0), "et_anindir", 0, dttStruct)
                    .Item("et_ancap") = ColonnaElaborata(dttEt.Rows(0), "et_ancap", 0, dttStruct)
                    .Item("et_ancitta") = ColonnaElaborata(dttEt.Rows(0), "et_ancitta", 0, dttStruct)
                    .Item("et_anprov") = ColonnaElaborata(dttEt.Rows(0), "et_anprov", 0, dttStruct)
                    .Item("et_ancodfis") = ColonnaElaborata(dttEt.Rows(0), "et_ancodfis", 0, dttStruct)
                    .Item("et_totacceva") = ColonnaElaborata(dttEt.Rows(0), "et_totacceva", 0, dttStruct)
                    .Item("et_tippaga_1") = ColonnaElaborata(dttEt.Rows(0), "et_tippaga_1", 0, dttStruct)
                    .Item("et_tippaga_2") = ColonnaElaborata(dttEt.Rows(0), "et_tippaga_2", 0, dttStruct)
                    .Item("et_tippaga_3") = ColonnaElaborata(dttEt.Rows(0), "et_tippaga_3", 0, dttStruct)
                    .Item("et_tippaga_4") = ColonnaElaborata(dttEt.Rows(0), "et_tippaga_4", 0, dttStruct)
                    .Item("et_tippaga_5") = ColonnaElaborata(dttEt.Rows(0), "et_tippaga_5", 0, dttStruct)
                    .Item("et_tippaga_6") = ColonnaElaborata(dttEt.Rows(0), "et_tippaga_6", 0, dttStruct)
                    .Item("et_tippaga_7") = ColonnaElaborata(dttEt.Rows(0), "et_tippaga_7", 0, dttStruct)
                    .Item("et_tippaga_8") = ColonnaElaborata(dttEt.Rows(0), "et_tippaga_8", 0, dttStruct)
                    .Item("et_dtiniz") = ColonnaElaborata(dttEt.Rows(0), "et_dtiniz", 0, dttStruct)
                    .Item("et_oriniz") = ColonnaElaborata(dttEt.Rows(0), "et_oriniz", 0, dttStruct)
                End If
                .Item("et_speimb") = ColonnaElaborata(dttEt.Rows(0), "et_speimb", 0, dttStruct)
                .Item("et_codbanc") = ColonnaElaborata(dttEt.Rows(0), "et_codbanc", 0, dttStruct)
                ' IIf evaluates both branches, so oApp.User.Nome is read even when strOperatore is
                ' set. An empty strOperatore falls back to the logged-in user's name.
                .Item("et_opnome") = IIf(strOperatore = "", oApp.User.Nome, strOperatore)
                ' ColonnaElaborata is still called for et_opnome, but its result is discarded. The
                ' column keeps the operator chosen on the line above.
                ColonnaElaborata(dttEt.Rows(0), "et_opnome", 0, dttStruct)
                ' The creation stamp is written only when the document does not exist yet, that is
                ' when bEsiste is False. Each stamp column is checked for in dttEt but written
                ' into dttEtTmp, and a column missing from dttEt is skipped.
                If Not bEsiste Then
                    If dttEt.Columns.Contains("et_datcreaz") Then .Item("et_datcreaz") = Now.ToShortDateString
                    ' Minutes are padded to two digits, so the time 9:05 yields the string "9,05"
                    ' rather than "9,5" before NTSCDec converts it. The date is written through
                    ' ToShortDateString, so its text depends on the current culture.
                    If dttEt.Columns.Contains("et_orcreaz") Then .Item("et_orcreaz") = NTSCDec(Now.Hour & "," & Now.Minute.ToString("00"))
                    ' The creating operator is copied from et_opnome, which was set just above, so
                    ' it matches the current operator.
                    If dttEt.Columns.Contains("et_opcreaz") Then .Item("et_opcreaz") = .Item("et_opnome")
                End If
                .Item("et_annotco") = ColonnaElaborata(dttEt.Rows(0), "et_annotco", 0, dttStruct)
                .Item("et_codstag") = ColonnaElaborata(dttEt.Rows(0), "et_codstag", 0, dttStruct)
                .Item("et_codcfam") = ColonnaElaborata(dttEt.Rows(0), "et_codcfam", 0, dttStruct)
                .Item("et_contfatt") = ColonnaElaborata(dttEt.Rows(0), "et_contfatt", 0, dttStruct)
                .Item("et_coddivi") = ColonnaElaborata(dttEt.Rows(0), "et_coddivi", 0, dttStruct)
                .Item("et_codcli") = ColonnaElaborata(dttEt.Rows(0), "et_codcli", 0, dttStruct)
                ' The store code comes from the first row of dttNegozio. That table must hold at
                ' least one row, or the indexer throws and the error path below runs.
                i = NTSCInt(dttNegozio.Rows(0).Item("tb_codstab"))
                ' ColonnaElaborata is called for et_codrepc, but its result is discarded. The PC
                ' code written below always comes from strNomePc.
                ColonnaElaborata(dttEt.Rows(0), "et_codrepc", 0, dttStruct)
                ' In the document branch, the retail extras are written to row 0 of
                ' oCleBoll.dttETC under tm_ names, together with tm_retail = "S". The matching et_
                ' columns of dttEtTmp are not set here, and oCleBoll.dttETC must already contain a
                ' row.
                If bDocu Then
                    oCleBoll.dttETC.Rows(0).Item("tm_codrepc") = strNomePc
                    oCleBoll.dttETC.Rows(0).Item("tm_codstab") = i
                    oCleBoll.dttETC.Rows(0).Item("tm_datpromo") = ColonnaElaborata(dttEt.Rows(0), "et_datpromo", 0, dttStruct)
                    oCleBoll.dttETC.Rows(0).Item("tm_orpromo") = ColonnaElaborata(dttEt.Rows(0), "et_orpromo", 0, dttStruct)
                    oCleBoll.dttETC.Rows(0).Item("tm_codtes") = ColonnaElaborata(dttEt.Rows(0), "et_codtes", 0, dttStruct)
                    oCleBoll.dttETC.Rows(0).Item("tm_pagato2v") = ColonnaElaborata(dttEt.Rows(0), "et_pagato2v", 0, dttStruct)
                    oCleBoll.dttETC.Rows(0).Item("tm_pagato2cambio") = ColonnaElaborata(dttEt.Rows(0), "et_pagato2cambio", 0, dttStruct)
                    oCleBoll.dttETC.Rows(0).Item("tm_pagato2valu") = ColonnaElaborata(dttEt.Rows(0), "et_pagato2valu", 0, dttStruct)
                    oCleBoll.dttETC.Rows(0).Item("tm_retail") = "S"
                Else
                    ' In the non-document branch, the same values go into et_ columns of dttEtTmp,
                    ' and et_retail is marked "S".
                    .Item("et_codrepc") = strNomePc
                    .Item("et_codstab") = i
                    .Item("et_datpromo") = ColonnaElaborata(dttEt.Rows(0), "et_datpromo", 0, dttStruct)
                    .Item("et_orpromo") = ColonnaElaborata(dttEt.Rows(0), "et_orpromo", 0, dttStruct)
                    .Item("et_codtes") = ColonnaElaborata(dttEt.Rows(0), "et_codtes", 0, dttStruct)
                    .Item("et_pagato2v") = ColonnaElaborata(dttEt.Rows(0), "et_pagato2v", 0, dttStruct)
                    .Item("et_pagato2cambio") = ColonnaElaborata(dttEt.Rows(0), "et_pagato2cambio", 0, dttStruct)
                    .Item("et_pagato2valu") = ColonnaElaborata(dttEt.Rows(0), "et_pagato2valu", 0, dttStruct)
                    .Item("et_retail") = "S"
                End If
                .Item("et_flboll") = ColonnaElaborata(dttEt.Rows(0), "et_flboll", 0, dttStruct)
                .Item("et_resto") = ColonnaElaborata(dttEt.Rows(0), "et_resto", 0, dttStruct)
                ' et_soloasa is copied only when et_tipork in dttEt is "R" or "Q". For any other
                ' type the column keeps its current value.
                Select Case NTSCStr(dttEt.Rows(0).Item("et_tipork"))
                    Case "R", "Q"
                        .Item("et_soloasa") = ColonnaElaborata(dttEt.Rows(0), "et_soloasa", 0, dttStruct)
                End Select
                ' For strTipo "D" or "O", a final pass copies dttEt values straight into dttEtTmp.
                If strTipo = "D" Or strTipo = "O" Then
                    'Aggiungo colonne calcolate 
                    dttStruct.AcceptChanges()
                    ' Columns whose names start with xx_ are skipped, as are columns that dttEtTmp
                    ' lacks. Every other column gets the value currently in row 0 of dttEt. That
                    ' replaces whatever this method set earlier in the column, including forced or
                    ' defaulted values, whenever the column exists in both tables.
                    For k = 0 To dttStruct.Columns.Count - 1
                        If dttStruct.Columns(k).ColumnName.StartsWith("xx_") Then
                        Else

                            If Not dttEtTmp.Columns.Contains(dttStruct.Columns(k).ColumnName) Then
                                Continue For
                            End If
                            dttEtTmp.Rows(0)(dttStruct.Columns(k).ColumnName) = dttEt.Rows(0)(dttStruct.Columns(k).ColumnName)
                        End If
                    Next
                End If
            End With




            ' True is returned only when every step above completes. The early exit after
            ' LeggiPers and the error path both return False.
            GeneraDocumento_CompletaTestata = True
            Exit Function

        Catch ex As Exception

            ' GestErrorCallThrow decides how an error is reported. In one case the GestError text
            ' is rethrown as an NTSException. In the other it is raised as a remote event,
            ' execution falls through, and the function returns the Boolean default, False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try
        ' Only the remote-event error path reaches this line, so the function ends with its
        ' default value of False.
        Exit Function
    End Function
End Class
