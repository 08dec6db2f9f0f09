' Saves one row of the dttEc table, or a row the caller has just deleted. For new or modified rows
' it checks that ec_codart is filled in. It then stamps the workstation, user and update time,
' recalculates promotions, and commits the table with AcceptChanges. A negative row index only
' recalculates promotions. Errors go through GestError and are either thrown or raised as a remote
' event.
Imports SytaVan.CLN__STD
Imports System.Data.SqlClient
Imports SytaVan.CLN_SQL
Imports SytaVan.SystemConst

Partial Public Class CLEREGSRE
   Inherits CLERECORE


    ''' <summary>
    ''' Returns False while unloading, when bNoSalvaRiga is set, when nRow is past the last row, or
    ''' when validation fails; on success it clears bHasChanges.
    ''' </summary>
    Public Overridable Shadows Function RecordSalva(ByVal nRow As Integer, ByVal bDelete As Boolean, ByRef dtrDeleted As DataRow) As Boolean

        Dim nResult As Integer
        Try
            If bInUnload Or bNoSalvaRiga Then
                Return False
            End If

            Dim dtrTmp As DataRow

            ' A non-null dtrDeleted takes precedence, and nRow is then ignored.
            If dtrDeleted Is Nothing Then
                If nRow < 0 Then
                    CalcolaPromozioni()
                    Return True
                End If
                If nRow >= dttEc.Rows.Count Then
                    Return False
                End If
                dtrTmp = dttEc.Rows(nRow)
            Else
                dtrTmp = dtrDeleted
            End If

            If bDelete = False Then
                If Not dtrTmp Is Nothing Then
                    With dtrTmp
                        If .RowState = DataRowState.Added Then
                            nResult = 1
                            ' A blank or whitespace-only code is rejected unless bNonValidare is
                            ' set.
                            If NTSCStr(.Item("ec_codart")).Trim = "" And Not bNonValidare Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129719711527772994, "Indicare il codice articolo")))
                                Return False
                            End If
                        End If

                        If .RowState = DataRowState.Modified Then
                            nResult = 2
                            If NTSCStr(.Item("ec_codart")).Trim = "" And Not bNonValidare Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129719710735475874, "Indicare il codice articolo")))
                                Return False
                            End If

                        End If


                        ' Unchanged rows with a blank ec_opnome are stamped too, so each saved row
                        ' gets an operator name.
                        If Me.bHasChanges Or nResult = 1 OrElse NTSCStr(.Item("ec_opnome")).Trim = "" Then
                            .Item("ec_codrepc") = strNomePc
                            .Item("ec_opnome") = oApp.User.Nome
                            .Item("ec_ultagg") = Now
                            CalcolaPromozioni()
                        End If

                        ' This commits every pending change in dttEc, not just this row.
                        dttEc.AcceptChanges()

                        ' After AcceptChanges any row still in the table is Unchanged, so
                        ' CorpoAfterInsert runs for added and modified rows alike.
                        If dtrTmp.RowState = DataRowState.Unchanged Then
                            CorpoAfterInsert(NTSCInt(dtrTmp.Item("ec_riga")))
                        End If
                    End With
                End If
            Else
                CalcolaPromozioni()
                dttEc.AcceptChanges()
            End If
            bHasChanges = False
            Return True
        Catch ex As Exception
            ' When the error is raised as an event instead of thrown, the function returns the
            ' default False.
            If GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

End Class
