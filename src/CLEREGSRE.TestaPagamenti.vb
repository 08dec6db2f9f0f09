' Reacts to edits of header columns of a sales document through one AfterColUpdate_TESTA_ handler
' per column, and keeps the detail rows in dttEc, the payment fields and the totals consistent.
' Discount edits recompute a header multiplier, revalue every detail row and then call
' CalcolaTotali; fee and amount edits only call CalcolaTotali. Payment edits also adjust
' collection fees, currency conversion, change or the cash limit check. Handlers share class state
' such as dttEc, dttEt and the flags bReqAuth, bNonEventiResto, bNoCaricaPromo and
' bInValidazArtico. Every handler routes exceptions through GestError in the same way.
Imports System.Data.SqlClient
Imports System.Math
Imports SytaVan.CLN__STD
Imports SytaVan.CLDCOMUN

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    ''Triggers for Column Update - Editing
    Public Overridable Function AfterColUpdate_TESTA_et_scont1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        ' The order is fixed: the header multiplier is recalculated first, then each row in dttEc
        ' is revalued, and the totals are computed only after every row has been updated.
        Try
            CalcolaMoltiplicatoreScontiTestata()
            For Each row As DataRow In dttEc.Rows
                SettaValoriRiga(row)
            Next
            CalcolaTotali()
            Return True
        Catch ex As Exception
            ' When GestErrorCallThrow is true, the error is rethrown wrapped in NTSException.
            ' Otherwise it is reported through ThrowRemoteEvent and the function ends without a
            ' Return, so it yields the Boolean default False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    ''' <summary>
    ''' Same sequence as the first header discount: multiplier, then every detail row, then totals.
    ''' </summary>
    Public Overridable Function AfterColUpdate_TESTA_et_scont2(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            CalcolaMoltiplicatoreScontiTestata()
            For Each row As DataRow In dttEc.Rows
                SettaValoriRiga(row)
            Next
            CalcolaTotali()
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    ''' <summary>
    ''' Revalues rows and totals like the other discounts, then checks each row with TestScontoMax
    ''' and can reject the new payment discount.
    ''' </summary>
    Public Overridable Function AfterColUpdate_TESTA_et_scopag(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim row As DataRow
        Try
            CalcolaMoltiplicatoreScontiTestata()
            For Each row In dttEc.Rows
                SettaValoriRiga(row)
            Next
            CalcolaTotali()
            ' bReqAuth is True during each check. The first failing row sets et_scopag back to 0
            ' and returns False, leaving bReqAuth True. With no rows, nothing is checked and the
            ' result is True.
            For Each row In dttEc.Rows
                bReqAuth = True
                If Not TestScontoMax(row) Then
                    ' Only the header field is reset here. This call does not repeat the row
                    ' values and totals computed above with the rejected discount.
                    e.Row.Item("et_scopag") = 0
                    Return False
                Else
                    bReqAuth = False
                End If
            Next
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    ''' <summary>
    ''' Collection fees change only the document totals, so the detail rows are not revalued. The
    ''' handlers for stamps, et_totomag, accessory expenses, rounding allowance and packing work the
    ''' same way.
    ''' </summary>
    Public Overridable Function AfterColUpdate_TESTA_et_speinc(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            CalcolaTotali()
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    Public Overridable Function AfterColUpdate_TESTA_et_bolli(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            CalcolaTotali()
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    Public Overridable Function AfterColUpdate_TESTA_et_totomag(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            CalcolaTotali()
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    Public Overridable Function AfterColUpdate_TESTA_et_speacc(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            CalcolaTotali()
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    Public Overridable Function AfterColUpdate_TESTA_et_codese(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            CalcolaPromozioni()
            CalcolaTotali()
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    ''' <summary>
    ''' Fees are loaded only when et_flspinc is "S", et_codpaga is nonzero and either the document
    ''' type is not "B" or bNonConsiderareSpeincSuDDTEmessi is False. For example, a type "B"
    ''' document with that flag set gets 0 even though et_flspinc is "S".
    ''' </summary>
    Public Overridable Function AfterColUpdate_TESTA_et_flspinc(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Dim dttTabpaga As New DataTable

        Try
            If e.Row.Item("et_flspinc").ToString = "S" AndAlso NTSCInt(e.Row.Item("et_codpaga")) <> 0 AndAlso
               ((Not bNonConsiderareSpeincSuDDTEmessi AndAlso NTSCStr(e.Row.Item("et_tipork")) = "B") OrElse NTSCStr(e.Row.Item("et_tipork")) <> "B") Then
                ' Looks up the payment code in TABPAGA for the current company, and the matching
                ' record lands in dttTabpaga.
                Call oCldGsre.ValCodiceDb(NTSCStr(e.Row.Item("et_codpaga")), strDittaCorrente, _
                                          "TABPAGA", "N", "", dttTabpaga)

                ' Rows(0) is read without a count check. If the lookup returns no row, the
                ' resulting exception goes to the catch block and et_speinc keeps its previous
                ' value.
                e.Row.Item("et_speinc") = NTSCDec(dttTabpaga.Rows(0)("tb_speinca"))
            Else
                e.Row.Item("et_speinc") = 0
            End If

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    Public Overridable Function AfterColUpdate_TESTA_et_pagato(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean

        Dim dttTabpaga As DataTable
        Dim codicePag As Integer

        Try
            ' A nonzero payment clears collection fees, except on type B documents when
            ' bNonConsiderareSpeincSuDDTEmessi is set. In every other case the fees are reloaded
            ' from the payment code's TABPAGA row, when that row exists and et_flspinc is "S".
            If NTSCDec(e.ProposedValue) <> 0 AndAlso _
                (Not bNonConsiderareSpeincSuDDTEmessi OrElse NTSCStr(e.Row.Item("et_tipork")) <> "B") Then
                e.Row.Item("et_speinc") = 0
            Else
                dttTabpaga = New DataTable
                ' The lookup runs even when et_codpaga is 0. The row count check below is what
                ' keeps the fee unchanged when nothing matches.
                codicePag = NTSCInt(e.Row.Item("et_codpaga"))
                Call oCldGsre.ValCodiceDb(codicePag.ToString, strDittaCorrente, _
                                          "TABPAGA", "N", "", dttTabpaga)
                If dttTabpaga.Rows.Count > 0 AndAlso NTSCStr(e.Row.Item("et_flspinc")) = "S" Then
                    e.Row.Item("et_speinc") = NTSCDec(dttTabpaga.Rows(0)("tb_speinca"))
                End If
            End If
            ' Totals are refreshed after the fee may have changed, and before the cash check so
            ' that the check runs on up-to-date totals.
            CalcolaTotali()
            ' Checks the newly proposed first payment amount against dttPaga1. The et_pagato2
            ' handler makes the same call with dttPaga2.
            SogliaMassimaContanti(NTSCDec(e.ProposedValue), dttPaga1)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    Public Overridable Function AfterColUpdate_TESTA_et_pagato2v(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Try
            ' When et_pagato2valu is 0, there is no foreign currency amount to convert and
            ' et_pagato2 is left untouched.
            If NTSCInt(e.Row.Item("et_pagato2valu")) = 0 Then
                Return True
            End If
            ' The second payment in document currency is the foreign amount times the exchange
            ' rate, passed through ArrDbl with oApp.NDecImporti. For example, 50 × 1.1 gives 55
            ' before ArrDbl.
            e.Row.Item("et_pagato2") = ArrDbl((NTSCDec(e.Row.Item("et_pagato2v")) * NTSCDec(e.Row.Item("et_pagato2cambio"))), oApp.NDecImporti)


            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function
    Public Overridable Function AfterColUpdate_TESTA_et_pagato2cambio(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Dim dttPers As New DataTable
        Dim bSaldaInAuto As Boolean = False
        Dim valorepagato2 As Decimal
        Try
            ' A zero rate exits early, which also keeps the division below from dividing by zero.
            If NTSCDec(e.Row.Item("et_pagato2cambio")) = 0 Then
                Return True
            End If

            ' The RetailDefSaldaInAuto setting is read from the first row that LeggiPers returns.
            ' If LeggiPers returns False, automatic settling stays off.
            If Me.LeggiPers("RetailDefSaldaInAuto", dttPers) Then
                bSaldaInAuto = CBool(dttPers.Rows(0)("val"))
            End If

            If bSaldaInAuto Then
                ' Converts back from document currency: an et_pagato2 of 110 at a rate of 1.1
                ' gives an et_pagato2v of 100.
                valorepagato2 = NTSCDec(e.Row.Item("et_pagato2")) / NTSCDec(e.Row.Item("et_pagato2cambio"))
                ' The field is written only when the value differs, which avoids a column change
                ' that would leave the value the same.
                If Not NTSCDec(e.Row.Item("et_pagato2v")) = valorepagato2 Then
                    e.Row.Item("et_pagato2v") = valorepagato2
                End If
            End If
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function
    Public Overridable Function AfterColUpdate_TESTA_et_pagato2(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Try
            CalcolaTotali()
            ' Same cash limit check as the first payment, but against the second payment table
            ' dttPaga2.
            SogliaMassimaContanti(NTSCDec(e.ProposedValue), dttPaga2)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    Public Overridable Function AfterColUpdate_TESTA_et_abbuono(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            CalcolaTotali()
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    Public Overridable Function AfterColUpdate_TESTA_et_speimb(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            CalcolaTotali()
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function
    Public Overridable Function AfterColUpdate_TESTA_et_resto(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' Lets the class write et_resto without running this logic again or raising AGGRESTO.
            If bNonEventiResto Then
                Return True
            End If
            ' The document type is read from the first row of dttEt, not from e.Row. Types "Q" and
            ' "R" skip the payment adjustment but still raise AGGRESTO.
            If NTSCStr(dttEt.Rows(0).Item("et_tipork")) <> "Q" And NTSCStr(dttEt.Rows(0).Item("et_tipork")) <> "R" Then
                ' Applies only when bPaga1Riba is set and a payment code exists.
                If bPaga1Riba = True And Not NTSCInt(e.Row.Item("et_codpaga")) = 0 Then
                    If NTSCDec(e.Row.Item("et_totdoc")) > NTSCDec(e.Row.Item("et_pagato2")) Then
                        ' The first payment absorbs what the second one leaves unpaid, and the
                        ' change is cleared. For example, an xx_dapagare of 120 and an et_pagato2
                        ' of 20 give an et_pagato of 100 and an et_resto of 0.
                        e.Row.Item("et_pagato") = NTSCDec(e.Row.Item("xx_dapagare")) - NTSCDec(e.Row.Item("et_pagato2"))
                        e.Row.Item("et_resto") = 0
                    Else
                        ' When the second payment already covers et_totdoc, the first payment
                        ' becomes 0 and et_resto is left as it is.
                        e.Row.Item("et_pagato") = 0
                    End If
                End If

            End If


            ' Every path that is not suppressed ends by raising AGGRESTO, whether or not a payment
            ' was changed.
            ThrowRemoteEvent(New NTSEventArgs("AGGRESTO:", ""))
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    ''' <summary>
    ''' A change to the promotion date reloads the promotions unless bNoCaricaPromo is set. The
    ''' et_orpromo handler below does the same for the time.
    ''' </summary>
    Public Overridable Function AfterColUpdate_TESTA_et_datpromo(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            If Not bNoCaricaPromo Then
                CaricaPromozioni()
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    Public Overridable Function AfterColUpdate_TESTA_et_orpromo(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            If Not bNoCaricaPromo Then
                CaricaPromozioni()
            End If

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    Public Overridable Function AfterColUpdate_TESTA_et_scorpo(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim I As Integer

        Try
            ' CSCORPORO is raised before the empty check, so it fires even when the document has
            ' no rows.
            Me.ThrowRemoteEvent(New NTSEventArgs("CSCORPORO", ""))

            If dttEc.Rows.Count = 0 Then
                Return True
            End If

            ' bInValidazArtico stays True only while SettaCondCommerciali is applied to each row.
            ' It is cleared before CalcolaTotali runs.
            bInValidazArtico = True
            For I = 0 To dttEc.Rows.Count - 1
                SettaCondCommerciali(True, False, False, dttEc.Rows(I), 0, 0, 1, False)
            Next
            bInValidazArtico = False

            CalcolaTotali()

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function


End Class
