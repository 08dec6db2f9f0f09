' Validates proposed values for columns of the document header row (the et_ fields). Each
' BeforeColUpdate_TESTA_ method checks the proposed code through ValCodice against a lookup table.
' When a code is rejected, the method writes the row's current value back into e.ProposedValue,
' which undoes the edit. Messages reach the user through ThrowRemoteEvent, and yes/no questions
' read the answer from RetValue. Several validators then copy the accepted header value onto every
' line of dttEc through ApplicaValSuTutteRighe, and on an error each one either rethrows it as an
' NTSException or reports it and returns False.
Imports System.Data.SqlClient
Imports System.Math

Imports SytaVan.CLN__STD
Imports SytaVan.CLN_VEND
Imports SytaVan.CLU_STRINGHE

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Validazione del pagamento 2
    ''' </summary>
    ''' --------------------------------------------------------------
    Public Overridable Function BeforeColUpdate_TESTA_et_codpaga2(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        ' Receives the PAGA lookup row filled by ValCodice; when it is accepted it replaces the
        ' shared dttPaga2.
        Dim dttAppPaga2 As New DataTable

        Try
            ' The ValCodice result is not tested here; the following checks only run when the
            ' lookup table came back with a row, otherwise the method returns True without
            ' touching dttPaga2.
            Me.ValCodice(e, "PAGA", "xx_codpaga2", oApp.Tr(Me, 129570006737187500, "Codice pagamento |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", dttAppPaga2)
            If dttAppPaga2.Rows.Count > 0 Then
                ' Only single-instalment terms are allowed as the second payment; for example,
                ' tb_numrate 3 shows the message, restores the old code and returns False.
                If NTSCInt(dttAppPaga2.Rows(0)("tb_numrate")) > 1 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129570006748750000, "Sul secondo codice pagamento è possibile indicare solo codici pagamento con una sola rata.")))

                    e.ProposedValue = e.Row("et_codpaga2")
                    Return False
                End If
                ' A blank tb_tipincecr reverts the value without a message and validates the old
                ' code again, so that its description comes back.
                If dttAppPaga2.Rows.Count > 0 AndAlso NTSCStr(dttAppPaga2.Rows(0)("tb_tipincecr")) = " " Then
                    ' Because ProposedValue already holds the old code here, the message in the
                    ' second ValCodice call would quote the old code, not the rejected one.
                    e.ProposedValue = e.Row("et_codpaga2")
                    Me.ValCodice(e, "PAGA", "xx_codpaga2", oApp.Tr(Me, 129570006759687500, "Codice pagamento |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", dttAppPaga2)
                    Return False
                End If
                ' dttEt.Rows(0) is the header row. The code is reverted silently when it equals
                ' the first payment code while et_pagato2valu is zero, or when
                ' MessaggiTesserePrepagate(…, False) returns False.
                If (NTSCInt(dttEt.Rows(0)("et_codpaga")) = NTSCInt(e.ProposedValue) AndAlso _
                   NTSCInt(dttEt.Rows(0)("et_pagato2valu")) = 0) OrElse _
                   Not MessaggiTesserePrepagate(dttAppPaga2, False) Then
                    e.ProposedValue = e.Row("et_codpaga2")
                    Return False
                End If

                ' dttPaga2 must be set before the next line, because
                ' SuperamentoPagamentoTesseraPrepagata receives it as the term to check the amount
                ' against.
                dttPaga2 = dttAppPaga2
                ' et_pagato2 is recomputed from its current amount against the newly accepted term.
                e.Row("et_pagato2") = SuperamentoPagamentoTesseraPrepagata(NTSCDec(e.Row("et_pagato2")), dttPaga2)
            End If

            Return True
        Catch ex As Exception
            ' When errors are only reported, the function reaches End Function without a Return
            ' and so returns False, the Boolean default.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Validazione del agente
    ''' </summary>
    ''' --------------------------------------------------------------
    Public Overridable Function BeforeColUpdate_TESTA_et_codagen(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' The ValCodice result is ignored and the method returns True unless an exception
            ' occurs, so the agent code is handled entirely inside ValCodice.
            Me.ValCodice(e, "CAGE", "xx_codagen", oApp.Tr(Me, 127792254860937500, "Codice agente |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", Nothing)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Validazione del agente 2
    ''' </summary>
    ''' --------------------------------------------------------------
    Public Overridable Function BeforeColUpdate_TESTA_et_codagen2(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' Same pattern as the first agent, checked against the same CAGE table but shown in
            ' xx_codagen2.
            Me.ValCodice(e, "CAGE", "xx_codagen2", oApp.Tr(Me, 127792255233593750, "Codice agente 2 |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", Nothing)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Validazione del listino
    ''' </summary>
    ''' --------------------------------------------------------------
    Public Overridable Function BeforeColUpdate_TESTA_et_listino(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' Values down to -2 are accepted, while -3 or lower is reverted. The method still
            ' returns True after the message, because the revert is done through ProposedValue.
            If NTSCInt(e.ProposedValue) < -2 Then
                e.ProposedValue = e.Row("et_listino")
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128521417299944000, "Listino non valido")))
            End If

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Validazione dello sconto 1
    ''' </summary>
    ''' --------------------------------------------------------------
    Public Overridable Function BeforeColUpdate_TESTA_et_scont1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' Accepts every value; the method is Overridable so a derived class can add its own
            ' checks.
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Validazione dello sconto 2
    ''' </summary>
    ''' --------------------------------------------------------------
    Public Overridable Function BeforeColUpdate_TESTA_et_scont2(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' Accepts every value; it is an overridable hook like the one for the first discount.
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Validazione dello scopag
    ''' </summary>
    ''' --------------------------------------------------------------
    Public Overridable Function BeforeColUpdate_TESTA_et_scopag(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' Accepts every value; it is an overridable hook.
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Validazione del codice IVA di testata
    ''' </summary>
    ''' --------------------------------------------------------------
    Public Overridable Function BeforeColUpdate_TESTA_et_codese(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim dttAppEc As New DataTable
        Dim drwEc As DataRow
        Dim rspIva As NTSEventArgs

        Try
            ' The flag stays True while line VAT codes may be rewritten. The Finally block clears
            ' it and then calls CalcolaPromozioni once, both after success and after an error.
            bInCalcoloPromo = True

            ' A code of zero with existing lines asks whether every line should go back to the VAT
            ' code of its own article.
            If NTSCInt(e.ProposedValue) = 0 _
                And dttEc.Rows.Count > 0 Then
                rspIva = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129737093048297593, _
                "Modificare il Codice IVA su tutte le righe di questo documento?"))
                ThrowRemoteEvent(rspIva)

                If rspIva.RetValue = "YES" Then
                    For Each drwEc In dttEc.Rows
                        ' Lines whose xxo_gift is "B" keep their VAT code and are skipped.
                        If NTSCStr(drwEc("xxo_gift")) = "B" Then Continue For
                        ' dttAppEc is refilled for each line. When the article lookup returns no
                        ' row, the line's VAT code becomes 0.
                        ValidaCodiceArticolo(drwEc("ec_codart").ToString, "", dttAppEc)
                        If dttAppEc.Rows.Count > 0 Then
                            drwEc("ec_codiva") = NTSCInt(dttAppEc.Rows(0)("ar_codiva"))
                        Else
                            drwEc("ec_codiva") = 0
                        End If
                    Next
                End If
            End If
            If Me.ValCodice(e, "CIVA", "xx_codese", oApp.Tr(Me, 127792255204062500, "Codice IVA |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", Nothing) Then
                ' Imposta il codice IVA su tutte le righe del documento
                If NTSCInt(e.ProposedValue) > 0 _
                And dttEc.Rows.Count > 0 Then
                    ApplicaValSuTutteRighe("ec_codiva", NTSCStr(e.ProposedValue), oApp.Tr(Me, 129737011704112881, "il Codice IVA"))
                End If
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            bInCalcoloPromo = False
            CalcolaPromozioni()
        End Try
    End Function


    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Validazione della contropartita vendite / acquisti
    ''' </summary>
    ''' --------------------------------------------------------------
    Public Overridable Function BeforeColUpdate_TESTA_et_controp(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim dttAppAr As New DataTable
        Dim lAppNumRig As Integer
        Dim rspControp As NTSEventArgs

        Try
            ' Same flow as the VAT code, except that no line is skipped and each line's contra
            ' account is the article's ar_controp plus lAgControp.
            If NTSCInt(e.ProposedValue) = 0 _
            And dttEc.Rows.Count > 0 Then
                rspControp = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128740035754257000, _
                "Modificare il Codice contropartita vendite/acquisti su tutte le righe di questo documento?"))
                ThrowRemoteEvent(rspControp)

                If rspControp.RetValue = "YES" Then
                    For lAppNumRig = 0 To dttEc.Rows.Count - 1
                        ValidaCodiceArticolo(NTSCStr(dttEc.Rows(lAppNumRig)("ec_codart")), "", dttAppAr)
                        If dttAppAr.Rows.Count > 0 Then
                            ' For example, ar_controp 4000 with lAgControp 10 gives 4010. When the
                            ' article is not found, the line gets 0.
                            dttEc.Rows(lAppNumRig)("ec_controp") = _
                            NTSCInt(dttAppAr.Rows(0)("ar_controp")) + lAgControp
                        Else
                            dttEc.Rows(lAppNumRig)("ec_controp") = 0
                        End If
                    Next
                End If
            End If


            If Me.ValCodice(e, "COVE", "xx_controp", oApp.Tr(Me, 128517054671070000, _
            "Codice CONTROPARTITA |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", Nothing) Then
                ' Imposta la contropartita su tutte le righe del documento
                If NTSCInt(e.ProposedValue) > 0 _
                And dttEc.Rows.Count > 0 Then
                    ApplicaValSuTutteRighe("ec_controp", NTSCStr(e.ProposedValue), oApp.Tr(Me, 129737090526376436, "il Codice contropartita"))
                End If
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Validazione del magazzino 1
    ''' </summary>
    ''' --------------------------------------------------------------
    Public Overridable Function BeforeColUpdate_TESTA_et_magaz(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        ' Tabella deposito
        Dim dttAppTa As New DataTable
        ' Holds the warehouses that GetMagazzinoPerTestata proposes when no code is given.
        Dim drwAppMagaz() As DataRow

        Try
            ' dttAppTa.Rows(0) is read directly below, so the code expects the lookup to have
            ' filled dttAppTa whenever ValCodice accepts a positive code.
            If Me.ValCodice(e, "MAGA", "xx_magaz", oApp.Tr(Me, 127792254916250000, "Codice magazzino 1 |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", dttAppTa) Then
                If NTSCInt(e.ProposedValue) > 0 Then
                    ' A warehouse is accepted only if its tb_codstab matches that of the shop row
                    ' in dttNegozio. A warehouse from another establishment is reverted and the
                    ' method returns False.
                    If (NTSCInt(dttAppTa.Rows(0)("tb_codstab")) <> NTSCInt(dttNegozio.Rows(0)("tb_codstab"))) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129738821161155374, "Il magazzino non appartiene a questo negozio.")))
                        e.ProposedValue = e.Row("et_magaz")
                        Return False
                    End If
                Else
                    ' For zero or negative input, a single candidate warehouse is filled in
                    ' automatically and validated again so its description is shown. With none or
                    ' several candidates, only a warning is given and the value stays as typed.
                    drwAppMagaz = GetMagazzinoPerTestata()
                    If drwAppMagaz.Length = 1 Then
                        e.ProposedValue = drwAppMagaz(0)("tb_codmaga")
                        Me.ValCodice(e, "MAGA", "xx_magaz", oApp.Tr(Me, 129738822319002614, "Codice magazzino 1 |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", Nothing)
                    Else
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129738819701907663, "Attenzione! Non è stato possibile definire il codice magazzino.")))
                    End If
                End If

                ' Unlike the VAT code and the contra account, the warehouse is copied to the lines
                ' whenever lines exist, including when the value was left at zero or below.
                If dttEc.Rows.Count > 0 Then
                    Me.ApplicaValSuTutteRighe("ec_magaz", NTSCStr(e.ProposedValue), oApp.Tr(Me, 129737090938563641, "il Codice Magazzino 1"))
                End If
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Validazione del magazzino 2
    ''' </summary>
    ''' --------------------------------------------------------------
    Public Overridable Function BeforeColUpdate_TESTA_et_magaz2(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' The accepted warehouse 2 is copied to the lines only when it is positive and dttEc
            ' has at least one line, so zero leaves the lines unchanged.
            If Me.ValCodice(e, "MAGA", "xx_magaz2", oApp.Tr(Me, 127792254958125000, "Codice magazzino 2 |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", Nothing) Then

                ' Imposta il magazzino 2 su tutte le righe del documento

                If NTSCInt(e.ProposedValue) > 0 _
                And dttEc.Rows.Count > 0 Then
                    If NTSCInt(e.ProposedValue) > 0 _
                        And dttEc.Rows.Count > 0 Then
                        Me.ApplicaValSuTutteRighe("ec_magaz2", NTSCStr(e.ProposedValue), oApp.Tr(Me, 129737091084854360, "il Codice Magazzino 2"))
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Validazione del magazzino impegnato / ordinato
    ''' </summary>
    ''' --------------------------------------------------------------
    Public Overridable Function BeforeColUpdate_TESTA_et_magimp(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' Only the lookup check applies. The result is ignored, the method returns True, and
            ' nothing is copied to the lines.
            Me.ValCodice(e, "MAGA", "xx_magimp", oApp.Tr(Me, 127792255410468750, "Codice magazzino impegni |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", Nothing)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

End Class
