' Validates columns of a row whose fields start with et_, each handler running as a proposed value
' arrives in a DataColumnChangeEventArgs, and fills in columns that depend on it. Most handlers
' pass the value to ValCodice with a lookup code and a target field, while the ABI, CAB and
' destination checks call oCldGsre.ValCodiceDb directly and read its output. Messages and yes/no
' questions go out through ThrowRemoteEvent, and the caller's answer comes back in the event's
' RetValue. A handler reports success by returning True, and every one shares the same catch
' block.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CLENTI
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class CLEREGSRE
    Inherits CLERECORE


    ''' <summary>
    ''' Runs ValCodice against the VETT lookup, ignoring its result, then may set et_acuradi to "V".
    ''' A zero carrier changes nothing else, and dttClie must already hold at least one row.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_vettor(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            Dim dttAnag As New DataTable
            ValCodice(e, "VETT", "xx_vettor", oApp.Tr(Me, 127792255031718750, "Codice vettore |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N")
            ' With no alternate destination (et_coddest = 0), only the customer's an_acuradi flag
            ' decides whether et_acuradi becomes "V".
            If Not NTSCInt(e.ProposedValue) = 0 _
                AndAlso NTSCInt(e.Row!et_coddest) = 0 Then 'NON VALIDIAMO SE HO UN DESTDIVERSA
                If NTSCStr(dttClie.Rows(0).Item("an_acuradi")) = "X" Then
                    e.Row!et_acuradi = "V"
                End If
            ElseIf Not NTSCInt(e.ProposedValue) = 0 _
                AndAlso NTSCInt(e.Row!et_coddest) <> 0 Then
                ' Looks up the destination by its code, scoped to the customer's an_conto, and
                ' fills dttAnag with the matching row when one exists.
                oCldGsre.ValCodiceDb(NTSCInt(e.Row!et_coddest).ToString _
                                    , strDittaCorrente, "DESTDIV", "N", "", dttAnag, dttClie.Rows(0)!an_conto.ToString(), "", "")
                ' And binds tighter than AndAlso, so this reads as count-check AndAlso (dd flag
                ' And an flag); an empty dttAnag short-circuits before Rows(0) is touched. Both
                ' flags must be "X" to set "V".
                If Not dttAnag.Rows.Count <= 0 AndAlso NTSCStr(dttAnag.Rows(0).Item("dd_acuradi")) = "X" And NTSCStr(dttClie.Rows(0).Item("an_acuradi")) = "X" Then
                    e.Row!et_acuradi = "V"
                End If
            End If
            BeforeColUpdate_TESTA_et_vettor = True
        Catch Excep As Exception
            ' GestErrorCallThrow chooses between raising an NTSException to the caller and sending
            ' the formatted error as a remote event.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Excep, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Excep, Me, , oApp.InfoError)))
            End If
            ' Leaving here keeps the function's Boolean result at its default False, so callers
            ' see the failure in both branches.
            Exit Function
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_vettor2(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' Same check as the first carrier, against the same VETT lookup but writing to
            ' xx_vettor2, with no et_acuradi follow-up.
            ValCodice(e, "VETT", "xx_vettor2", oApp.Tr(Me, 127792255442031250, "Codice vettore 2 |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N")
            BeforeColUpdate_TESTA_et_vettor2 = True
        Catch Excep As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Excep, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Excep, Me, , oApp.InfoError)))
            End If
            Exit Function
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_caustra(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' The transport reason is checked against the CAUM lookup, and a zero value is
            ' formatted in the message as "0".
            ValCodice(e, "CAUM", "xx_caustra", oApp.Tr(Me, 127792255113281250, "Causale trasporto |" & NTSCInt(e.ProposedValue).ToString & "| non corretta"), "N")
            BeforeColUpdate_TESTA_et_caustra = True
        Catch Excep As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Excep, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Excep, Me, , oApp.InfoError)))
            End If
            Exit Function
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_porto(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' A value of exactly one space is left as it is. Any other value has all its spaces
            ' removed, so "A B" becomes "AB" before validation.
            If Not NTSCStr(e.ProposedValue) = " " Then
                e.ProposedValue = NTSCStr(e.ProposedValue).Replace(" ", "")
            End If
            ' Passes "S", like the family handler, and shows the raw proposed value in quotes
            ' instead of converting it through NTSCInt.
            ValCodice(e, "PORT", "xx_porto", oApp.Tr(Me, 127792255153906250, "Codice porto '|" & e.ProposedValue.ToString & "|' non corretto"), "S")
            BeforeColUpdate_TESTA_et_porto = True
        Catch Excep As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Excep, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Excep, Me, , oApp.InfoError)))
            End If
            Exit Function
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_codaspe(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' An empty value skips validation entirely and is accepted. Unlike the other handlers,
            ' the target field passed is et_aspetto itself.
            If Not e.ProposedValue.ToString = "" Then
                ValCodice(e, "ASPE", "et_aspetto", oApp.Tr(Me, 127792255281250000, "Codice aspetto esteriore dei beni |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N")
            End If
            BeforeColUpdate_TESTA_et_codaspe = True
        Catch Excep As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Excep, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Excep, Me, , oApp.InfoError)))
            End If
            Exit Function
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_annpar(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' Zero is always allowed. Any other year must lie in 1900..2099, so 1850 or 2100 is
            ' rejected.
            If Not NTSCInt(e.ProposedValue) = 0 Then
                If (NTSCInt(e.ProposedValue) < 1900) Or _
                    (NTSCInt(e.ProposedValue) > 2099) Then
                    ' On a rejected year the proposed value is replaced by the column's current
                    ' value, so the edit is undone. The handler still returns True after the
                    ' message.
                    e.ProposedValue = e.Row!et_annpar
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128661419693750000, "L'anno partita deve essere o 0 o un numero compreso tra 1900 e 2099")))
                End If
            End If
            BeforeColUpdate_TESTA_et_annpar = True
        Catch Excep As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Excep, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Excep, Me, , oApp.InfoError)))
            End If
            Exit Function
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_abi(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            Dim strCod As String = ""
            ' Clearing ABI blanks the first bank field, resets CAB to "0" and blanks the second
            ' bank field, so no CAB stays attached to a removed ABI.
            If NTSCInt(e.ProposedValue) = 0 Then
                e.Row!et_banc1 = ""
                e.Row!et_cab = "0"
                e.Row!et_banc2 = ""
            Else
                ' ValCodiceDb returns True when the code exists and writes the found description
                ' into strCod, which is passed by reference.
                If Not oCldGsre.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ABI", "N", strCod, Nothing, "", "", "") Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222104531250, "Codice ABI |" & NTSCInt(e.ProposedValue).ToString & "| non corretto")))
                    ' Restores the column's current value so the invalid ABI is not stored, then
                    ' returns False without resetting the dependent fields.
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    Return False
                Else
                    e.Row!et_banc1 = strCod
                    ' A new ABI invalidates the previous CAB, so CAB is reset to "0" and its bank
                    ' field cleared. The CAB handler checks codes against et_abi.
                    e.Row!et_cab = "0"
                    e.Row!et_banc2 = ""
                End If
            End If
            BeforeColUpdate_TESTA_et_abi = True
        Catch Excep As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Excep, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Excep, Me, , oApp.InfoError)))
            End If
            Exit Function
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_cab(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            Dim strCod As String = ""
            ' A zero CAB only blanks et_banc2. et_banc1 belongs to the ABI and is left alone.
            If NTSCInt(e.ProposedValue) = 0 Then
                e.Row!et_banc2 = ""
            Else
                ' The current row's et_abi is passed as a lookup argument, so a CAB is checked
                ' within the ABI already stored on the row.
                If Not oCldGsre.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "CAB", "N", strCod, Nothing, e.Row!et_abi.ToString, "", "") Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222104687500, "Codice CAB |" & NTSCInt(e.ProposedValue).ToString & "| non corretto")))
                    ' On failure the old CAB is put back and False is returned, leaving et_banc2
                    ' unchanged.
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    Return False
                Else
                    e.Row!et_banc2 = strCod
                End If
            End If
            BeforeColUpdate_TESTA_et_cab = True
        Catch Excep As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Excep, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Excep, Me, , oApp.InfoError)))
            End If
            Exit Function
        End Try
    End Function


    Public Overridable Function BeforeColUpdate_TESTA_et_codcena(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' Unlike most handlers, a failed ValCodice stops the handler here with False before
            ' any body rows are touched.
            If Not ValCodice(e, "CENA", "xx_codcena", oApp.Tr(Me, 127792255357343750, "Codice centro |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N") Then Return False
            ' During the change event e.Row still holds the old centre, so this compares old
            ' against new. The question is asked only when the value really changes and body rows
            ' exist in dttEc.
            If Not (NTSCInt(e.ProposedValue) = NTSCInt(e.Row!et_codcena)) And Not dttEc.Rows.Count = 0 Then
                Dim eArg As NTSEventArgs
                eArg = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129270320769952968, "Il Centro nella testata è cambiato." & vbCrLf & "Applicare la modifica anche alle righe del corpo?"))
                ' ThrowRemoteEvent is expected to fill eArg.RetValue with the answer, and only
                ' "YES" propagates the change.
                ThrowRemoteEvent(eArg)
                If eArg.RetValue = "YES" Then
                    Dim r As DataRow
                    For Each r In dttEc.Rows
                        r!ec_codcena = NTSCInt(e.ProposedValue)
                        ' AcceptChanges commits each body row's edit, so its RowState goes back to
                        ' Unchanged right after the centre is copied.
                        r.AcceptChanges()
                    Next
                End If
            End If
            BeforeColUpdate_TESTA_et_codcena = True
        Catch Excep As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Excep, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Excep, Me, , oApp.InfoError)))
            End If
            Exit Function
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_codcfam(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' Family codes are passed with "S" and shown in quotes without NTSCInt, like the port
            ' code.
            ValCodice(e, "CFAM", "xx_codcfam", oApp.Tr(Me, 127792255559687500, "Codice famiglia '|" & e.ProposedValue.ToString & "|' non corretto"), "S")
            BeforeColUpdate_TESTA_et_codcfam = True
        Catch Excep As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Excep, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Excep, Me, , oApp.InfoError)))
            End If
            Exit Function
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_codstag(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' Season codes use the STAG lookup, and the numeric value is formatted through NTSCInt
            ' for the message.
            ValCodice(e, "STAG", "xx_codstag", oApp.Tr(Me, 128517056871770000, "Codice stagione (Taglie e colori) |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N")
            BeforeColUpdate_TESTA_et_codstag = True
        Catch Excep As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Excep, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Excep, Me, , oApp.InfoError)))
            End If
            Exit Function
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_annotco(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' Rejects only when bModTCO is set, the year is non-zero and it falls outside
            ' 1900..2099. For example, 2150 with bModTCO true is rejected, and 0 is accepted.
            If ((NTSCInt(e.ProposedValue.ToString) < 1900) Or _
                (NTSCInt(e.ProposedValue.ToString) > 2099)) And bModTCO And Not NTSCInt(e.ProposedValue.ToString) = 0 Then
                ' Instead of restoring the old value, the proposed year is replaced with the
                ' current calendar year before returning False.
                e.ProposedValue = Date.Now.Year
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128517059668408000, "Indicare un ANNO taglie e colori compreso tra 1900 e 2099")))
                Return False
            End If
            BeforeColUpdate_TESTA_et_annotco = True
        Catch Excep As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Excep, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Excep, Me, , oApp.InfoError)))
            End If
            Exit Function
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_codbanc(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' Our-bank codes use the BANC lookup. The ValCodice result is not checked, so the
            ' handler returns True after it.
            ValCodice(e, "BANC", "xx_codbanc", oApp.Tr(Me, 127792255474843750, "Codice nostra banca |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N")
            BeforeColUpdate_TESTA_et_codbanc = True
        Catch Excep As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Excep, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Excep, Me, , oApp.InfoError)))
            End If
            Exit Function
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_contfatt(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            Dim eArg As NTSEventArgs
            Dim dttAnag As New DataTable
            ' ValCodice is given dttAnag, and after the call a non-empty table is taken as the
            ' found customer/supplier row whose fields can be copied.
            ValCodice(e, "ANAGRACF", "xx_contfatt", oApp.Tr(Me, 127792254686093750, "Codice cliente/fornitore per conto fatturazione |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", dttAnag)
            If dttAnag.Rows.Count > 0 Then
                eArg = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128661412794375000, "Inserire sul documento corrente l'ABI/CAB/Condizioni pagamento, codice esenzione del cliente/fornitore di fatturazione?"))
                ThrowRemoteEvent(eArg)
                ' On "YES" the bank data (ABI, CAB, both bank fields, our bank) and the exemption
                ' code are copied unconditionally from the billing account's row.
                If eArg.RetValue = "YES" Then
                    e.Row!et_abi = dttAnag.Rows(0).Item("an_abi")
                    e.Row!et_cab = dttAnag.Rows(0).Item("an_cab")
                    e.Row!et_banc1 = dttAnag.Rows(0).Item("an_banc1")
                    e.Row!et_banc2 = dttAnag.Rows(0).Item("an_banc2")
                    e.Row!et_codbanc = dttAnag.Rows(0).Item("an_codbanc")
                    ' Payment terms are copied only when the account has a non-zero an_codpag and
                    ' bNoPagamentiProposti is off. Otherwise et_codpaga keeps its value.
                    If Not NTSCInt(dttAnag.Rows(0).Item("an_codpag")) = 0 And Not bNoPagamentiProposti Then
                        e.Row!et_codpaga = dttAnag.Rows(0).Item("an_codpag")
                    End If
                    e.Row!et_codese = dttAnag.Rows(0).Item("an_codese")
                End If
            End If
            BeforeColUpdate_TESTA_et_contfatt = True
        Catch Excep As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Excep, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Excep, Me, , oApp.InfoError)))
            End If
            Exit Function
        End Try
    End Function
End Class
