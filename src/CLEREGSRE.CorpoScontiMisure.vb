' Column-change handlers for rows of the CORPO table. Each BeforeColUpdate_CORPO_* function checks
' or rewrites e.ProposedValue before a column is written. AfterColUpdate_CORPO runs after any
' column change and skips changes flagged in advance in strPrevCelValue. For every other change it
' marks the body as modified, raises GRIAGG, and calls the matching AfterColUpdate_CORPO_<column>
' method by reflection. AfterColUpdate_CORPO_ec_codart handles a new article code: it validates
' the code, clears order links, recomputes totals and promotions, and then raises events for the
' front end.
Imports SytaVan.CLN_SQL
Imports SytaVan.CLN__STD
Imports System.Data.SqlClient
Imports System.Math
Imports SytaVan.CLN_DATETIME
Partial Public Class CLEREGSRE
    Inherits CLERECORE

#Region "Controlli BeforeColUpdate"
    Public Overridable Function BeforeColUpdate_CORPO_ec_scontv(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' When xxo_gift holds anything other than "N", the value is forced to 0, which also
            ' lets it pass the quantity check below.
            If NTSCStr(e.Row("xxo_gift")) <> "N" Then
                e.ProposedValue = 0
            End If
            ' A nonzero value is refused on a zero-quantity row: the message is raised and the old
            ' ec_scontv value is put back.
            If NTSCDec(e.Row("ec_quant")) = 0 And NTSCDec(e.ProposedValue) <> 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129882911106594890, "Non si può indicare l'abbuono sulle righe con quantità 0.")))
                e.ProposedValue = e.Row("ec_scontv")
                Return False
            End If
            ' A positive value takes the sign of quantity times price. For example, quant -1 and
            ' prezzo 10 give -10, so a proposed 5 becomes -5. Values that are already negative are
            ' left as they are.
            If NTSCDec(e.Row("ec_quant")) * NTSCDec(e.Row("ec_prezzo")) < 0 And NTSCDec(e.ProposedValue) > 0 Then
                e.ProposedValue = -NTSCDec(e.ProposedValue)
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_CORPO_ec_salcon(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' A row with ec_orriga 0 always gets "C", whatever value was proposed.
            If NTSCInt(e.Row("ec_orriga")) = 0 Then
                e.ProposedValue = "C"
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_CORPO_ec_codnomc(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim dtbNomc As New DataTable
        Try
            ' Blank codes skip the check. A code that fails ValCodiceDb for the current company is
            ' replaced by a single space after the message is raised.
            If NTSCStr(e.ProposedValue).Trim <> "" Then
                If Not oCldGsre.ValCodiceDb(NTSCStr(e.ProposedValue), strDittaCorrente, "TARIC", "S", "", Nothing, "", "", "") Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129882793186702833, "Codice nomenclatura combinata |" & e.ProposedValue.ToString & "| non corretto")))
                    e.ProposedValue = " "
                End If
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            dtbNomc.Clear()
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_CORPO_ec_massakg(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' The weight is zeroed only when bNoPesiSuRigheKitFittizie is set and ec_flkit is "A"
            ' or "T". Otherwise the proposed value is kept.
            If Not bNoPesiSuRigheKitFittizie Then Return True
            If NTSCStr(e.Row("ec_flkit")) = "A" OrElse NTSCStr(e.Row("ec_flkit")) = "T" Then e.ProposedValue = 0
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_CORPO_ec_massaum2(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' Same rule as ec_massakg, applied to the second-unit mass.
            If Not bNoPesiSuRigheKitFittizie Then Return True
            If NTSCStr(e.Row("ec_flkit")) = "A" OrElse NTSCStr(e.Row("ec_flkit")) = "T" Then e.ProposedValue = 0
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

#End Region
#Region "Controlli AfterColUpdate"
    Public Overridable Sub AfterColUpdate_CORPO(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim strMethName As String
        Dim mInfo As System.Reflection.MethodInfo

        Try
            ' strPrevCelValue holds upper-case column names, each followed by ";". A listed change
            ' consumes one entry and is not processed further. For example, "EC_QUANT;EC_PREZZO;"
            ' with a change to ec_quant removes 9 characters and leaves "EC_PREZZO;".
            If strPrevCelValue.Contains(e.Column.ColumnName.ToUpper & ";") Then
                strPrevCelValue = strPrevCelValue.Remove(strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";"), e.Column.ColumnName.ToUpper.Length + 1)
                Exit Sub
            End If

            ' Changes made while bInApertura is set, and changes to xxo_bnew, do not mark the body
            ' or the object as changed.
            If Not bInApertura And e.Column.ColumnName <> "xxo_bnew" Then
                bCorpoModificato = True
                Me.bHasChanges = True
            End If

            ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName & "§" & e.Column.ColumnName))
            ' The column name is lower-cased before lookup, so ec_codart resolves to
            ' AfterColUpdate_CORPO_ec_codart. GetMethod finds only public methods, and the
            ' handler's Boolean result is discarded.
            strMethName = "AfterColUpdate_CORPO_" & e.Column.ColumnName.ToLower
            mInfo = Me.GetType.GetMethod(strMethName)
            If Not mInfo Is Nothing Then
                mInfo.Invoke(Me, New Object() {sender, e})
            End If

            ' The grid colours are reapplied after the column handler runs, so they reflect any
            ' values it set.
            AssegnaColoriGriglia(e.Row)

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    Public Overridable Function AfterColUpdate_CORPO_ec_codart(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Dim dtrPrec As DataRowState
        Dim dtbRetailModInsArtico As New DataTable
        Try
            ' The EAN-128 barcode is reset on every code change so it cannot carry over to the
            ' next row.
            strEAN128Barcode = ""

            ' The row is deleted and the table accepts changes, which removes the row from dttEc.
            ' The flag stays set only while bDopoArticoloNuovaRiga is true.
            If bAccorpaDeleteRow Then
                If Not bDopoArticoloNuovaRiga Then bAccorpaDeleteRow = False
                e.Row.Delete()


                dttEc.AcceptChanges()

                ThrowRemoteEvent(New NTSEventArgs("LEGGIDISP:", ""))
                Return False
            End If

            ' Clearing the code deletes the row unless the article detail is open.
            If NTSCStr(e.ProposedValue).Trim = "" Then
                If Not bInDettaglioArticolo Then e.Row.Delete()
                Return True
            End If

            ' bInValidazArtico marks the standard validation. It is also reset in Finally, so an
            ' early return or an exception cannot leave it set.
            bInValidazArtico = True

            If Not AfterColUpdate_CORPO_ec_codart_STD(sender, e) Then Return False

            ' Changing the code drops any link to an order line and sets ec_salcon back to "C".
            If NTSCInt(e.Row("ec_ornum")) > 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128678655797187500, "Il cambio del codice articolo di questa riga, comporta l'eliminazione di ogni riferimento alla riga d'ordine indicata.")))
                e.Row("ec_ortipo") = " "
                e.Row("ec_oranno") = 0
                e.Row("ec_orserie") = " "
                e.Row("ec_ornum") = 0
                e.Row("ec_orriga") = 0
                e.Row("ec_salcon") = "C"
            End If

            ' When the code is "D", all twelve ec_codrepr fields are zeroed.
            If NTSCStr(e.Row("ec_codart")) = "D" Then
                e.Row("ec_codrepr1") = 0
                e.Row("ec_codrepr2") = 0
                e.Row("ec_codrepr3") = 0
                e.Row("ec_codrepr4") = 0
                e.Row("ec_codrepr5") = 0
                e.Row("ec_codrepr6") = 0
                e.Row("ec_codrepr1out") = 0
                e.Row("ec_codrepr2out") = 0
                e.Row("ec_codrepr3out") = 0
                e.Row("ec_codrepr4out") = 0
                e.Row("ec_codrepr5out") = 0
                e.Row("ec_codrepr6out") = 0
            End If

            bInValidazArtico = False

            ' The row state is captured before CalcolaTotali and CalcolaPromozioni, because they
            ' may change it.
            dtrPrec = e.Row.RowState
            CalcolaTotali()
            CalcolaPromozioni()

            ' If the row was detached during the recalculation, there is nothing left to restore
            ' or display.
            If e.Row.RowState = DataRowState.Detached Then
                Return True
            End If

            ' AcceptChanges followed by SetAdded or SetModified restores the captured state, so
            ' the row is still saved as new or modified. Unchanged rows are left as they are.
            Select Case dtrPrec
                Case DataRowState.Added
                    e.Row.AcceptChanges()
                    e.Row.SetAdded()
                Case DataRowState.Modified
                    e.Row.AcceptChanges()
                    e.Row.SetModified()
            End Select

            ' MODINSART is raised only for new rows, and only when the RetailModInsArtico setting
            ' is read, has a row and its val is true.
            If e.Row.RowState = DataRowState.Added Then
                If LeggiPers("RetailModInsArtico", dtbRetailModInsArtico) Then
                    If dtbRetailModInsArtico.Rows.Count > 0 Then
                        If CBool(dtbRetailModInsArtico.Rows(0)("val")) Then
                            ThrowRemoteEvent(New NTSEventArgs("MODINSART", ""))
                        End If
                    End If
                End If
                ' The line is not sent to the display while promotions are being calculated.
                If Not bInCalcoloPromo Then DisplayECR(e.Row)
            End If

            ' ANNULRESO is raised only for a return, a defect or a gift sale, and only when
            ' bAnnullaResoDifetto is set.
            If bReso OrElse bDifetto OrElse strOmaggio <> "" Then
                If bAnnullaResoDifetto Then
                    ThrowRemoteEvent(New NTSEventArgs("ANNULRESO", ""))
                End If
            End If

            ApplicaComandiTastierino(e.Row)

            ThrowRemoteEvent(New NTSEventArgs("AGGICAMPI", ""))

            ' For a non-gift row with RetailPrezzo0Enab true, a zero price unlocks price entry
            ' (SBLOCCPRZ) and any other price locks it (BLOCCAPRZ).
            If NTSCStr(e.Row("xxo_gift")) = "N" Then
                If LeggiPers("RetailPrezzo0Enab", dtbRetailModInsArtico) Then
                    If CBool(dtbRetailModInsArtico.Rows(0)("val")) Then
                        If NTSCDec(e.Row("ec_prezzo")) = 0 Then
                            ThrowRemoteEvent(New NTSEventArgs("SBLOCCPRZ", ""))
                        Else
                            ThrowRemoteEvent(New NTSEventArgs("BLOCCAPRZ", ""))
                        End If
                    End If

                End If
            End If

            ' The availability request carries the article, warehouse, phase and commessa fields,
            ' separated by "§".
            ThrowRemoteEvent(New NTSEventArgs("LEGGIDISP:" & NTSCStr(e.Row("ec_codart")) & "§" & _
                                  NTSCStr(e.Row("ec_magaz")) & "§" & _
                                  NTSCStr(e.Row("ec_fase")) & "§" & _
                                  NTSCStr(e.Row("ec_commeca")), ""))

            Return True

        Catch ex As Exception
            ' GestErrorCallThrow decides whether the error is rethrown as an NTSException.
            ' Otherwise it is reported through a remote event and the function returns False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            bInValidazArtico = False
        End Try
    End Function


#End Region

End Class
