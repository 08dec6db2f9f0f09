' Keeps body-grid rows consistent when a column changes, and serves lookups from reference tables
' that are cached on this object. The numeric lot (ec_lotto) and the lot text (xxo_lottox) are
' validated through oCldGsre.ValCodiceDb and kept in step with each other. Flag columns recolour
' the row, and manual commission values set their flags. Each lookup table is loaded on first use,
' keyed by its code and reused after that. Errors either rethrow as NTSException or go out as a
' remote event, depending on GestErrorCallThrow.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports SytaVan.CLN__STD

Partial Public Class CLEREGSRE
	Inherits CLERECORE
	
	''' <summary>
	''' Validates a new numeric lot against ANALOTTI for the row's article and copies its lot text
	''' into xxo_lottox. It returns True only when the lot is found. A zero lot, an unknown lot or
	''' an error all leave it False.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_lotto(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
		Dim dttCodice As New DataTable
        Try
            ' A zero lot means no lot, so the text is blanked and nothing is looked up.
            If NTSCInt(e.ProposedValue.ToString) = 0 Then
                e.Row("xxo_lottox") = ""
                Exit Function
            End If
            oCldGsre.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ANALOTTI", "S", "", dttCodice, NTSCStr(e.Row("ec_codart")), "", "")
            If dttCodice.Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129513219111285131, "Codice lotto inesistente")))
                ' An unknown lot is reported and then reset to 0, so the row never keeps a lot
                ' number that has no lot record.
                e.Row("ec_lotto") = 0
                Exit Function
            End If
            ' Assigning a DataRow column raises a column change even when the value is the same.
            ' Comparing first avoids an extra change on xxo_lottox when the text already matches.
            If NTSCStr(e.Row("xxo_lottox")) <> NTSCStr(dttCodice.Rows(0).Item("alo_lottox")) Then
                e.Row("xxo_lottox") = NTSCStr(dttCodice.Rows(0).Item("alo_lottox"))
            End If
            AfterColUpdate_CORPO_ec_lotto = True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            ' Runs on every exit path, including the early Exit Function branches, so the lookup
            ' table is always emptied.
            dttCodice.Clear()
        End Try
    End Function
	
	''' <summary>
	''' Works in the opposite direction from the ec_lotto handler. It resolves lot text against
	''' ANALOTTIX for the row's article and stores the matching numeric lot. Unknown text raises no
	''' message: intCod stays 0, so ec_lotto becomes 0.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_xxo_lottox(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
		Dim dttCodice As New DataTable
		Dim intCod As Integer = 0
        Try
            ' Empty text clears the numeric lot and skips the lookup. The handler then returns
            ' False.
            If NTSCStr(e.ProposedValue) = "" Then
                e.Row("ec_lotto") = 0
                Exit Function
            End If
            oCldGsre.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ANALOTTIX", "S", "", dttCodice, NTSCStr(e.Row("ec_codart")), "", "")
            If dttCodice.Rows.Count <> 0 Then
                intCod = NTSCInt(dttCodice.Rows(0).Item("alo_lotto"))
            End If
            ' The guard keeps the two lot handlers from reassigning each other without end. When
            ' ec_lotto already holds intCod, no further change is raised.
            If NTSCInt(e.Row("ec_lotto")) <> intCod Then
                e.Row("ec_lotto") = intCod
            End If
            AfterColUpdate_CORPO_xxo_lottox = True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            dttCodice.Clear()
        End Try
    End Function
	
	''' <summary>
	''' Reapplies commercial conditions after ec_codtpro changes, using the article's ar_clascon and
	''' nClscan. A blank article returns False without recalculating. If dttArti is empty, it still
	''' returns True but recalculates nothing.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_codtpro(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
		Try
			If e.Row("ec_codart").ToString.Trim = "" Then Exit Function
			If dttArti.Rows.Count > 0 Then
				SettaCondCommerciali(True, True, True, e.Row, NTSCInt(dttArti.Rows(0).Item("ar_clascon")), nClscan, 0, True)
			End If
			AfterColUpdate_CORPO_ec_codtpro = True
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
		End Try
		
	End Function
	
	Public Overridable Function AfterColUpdate_CORPO_ec_percvst(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
		Try
            ' ec_valstat is ec_valore times ec_percvst / 100, rounded as SettaValoriRiga does: valore
            ' 199 at 15 gives 29.85. Only a change of ec_percvst recalculates it here; a change of
            ' ec_valore does not.
            e.Row("ec_valstat") = ArrDbl(NTSCDec(e.Row("ec_valore")) * NTSCDec(e.Row("ec_percvst")) / 100, oCldGsre.TrovaNdec(0))
			AfterColUpdate_CORPO_ec_percvst = True
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
		End Try
		
	End Function
	
	''' <summary>
	''' Recolours the row when this flag changes. Like the other flag handlers below, it never
	''' assigns its return value, so it returns False even when colouring succeeds.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_flprzmod(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
		
		Try
			AssegnaColoriGriglia(e.Row)
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
		End Try
		
	End Function
	
	''' <summary>
	''' Same recolouring as the ec_flprzmod handler, triggered by the first discount flag.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_flsc1mod(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
		
		Try
			AssegnaColoriGriglia(e.Row)
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
		End Try
		
	End Function
	
	Public Overridable Function AfterColUpdate_CORPO_ec_flsc2mod(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
		
		Try
			AssegnaColoriGriglia(e.Row)
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
		End Try
		
	End Function
	
	Public Overridable Function AfterColUpdate_CORPO_ec_flsc3mod(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
		
		Try
			AssegnaColoriGriglia(e.Row)
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
		End Try
		
	End Function
	
	''' <summary>
	''' Same recolouring, for the fourth discount flag; the fifth and sixth follow below.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_flsc4mod(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
		
		Try
			AssegnaColoriGriglia(e.Row)
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
		End Try
		
	End Function
	
	Public Overridable Function AfterColUpdate_CORPO_ec_flsc5mod(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
		
		Try
			AssegnaColoriGriglia(e.Row)
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
		End Try
		
	End Function
	
	Public Overridable Function AfterColUpdate_CORPO_ec_flsc6mod(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
		
		Try
			AssegnaColoriGriglia(e.Row)
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
		End Try
		
	End Function
	
	''' <summary>
	''' Same recolouring, for the first and second commission flags.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_flprov1mod(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
		
		Try
			AssegnaColoriGriglia(e.Row)
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
		End Try
		
	End Function
	
	Public Overridable Function AfterColUpdate_CORPO_ec_flprov2mod(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
		
		Try
			AssegnaColoriGriglia(e.Row)
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
		End Try
		
	End Function
	
	''' <summary>
	''' A changed ec_vprovv is treated as a manual commission, so ec_flprov1mod is set to "S". That
	''' assignment raises its own column change on the flag column.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_vprovv(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
		
		Try
			e.Row("ec_flprov1mod") = "S"
			AfterColUpdate_CORPO_ec_vprovv = True
			
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
		End Try
		
	End Function
	
	''' <summary>
	''' Same as ec_vprovv, but for the second commission value and its flag ec_flprov2mod.
	''' </summary>
	Public Overridable Function AfterColUpdate_CORPO_ec_vprovv2(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
		
		Try
			e.Row("ec_flprov2mod") = "S"
			AfterColUpdate_CORPO_ec_vprovv2 = True
			
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
		End Try
		
	End Function
	
	''' <summary>
	''' Maps a one-letter block code to its translated label: N, I, F, R or B. Any other value,
	''' including an empty string, falls to the unknown-block label with the code embedded in the
	''' text.
	''' </summary>
	Public Overridable Function DescrBlocco(ByVal strTipo As String) As String
		Select Case strTipo
			Case "N"
				DescrBlocco = oApp.Tr(Me, 128661971238906250, "NESSUN BLOCCO")
			Case "I"
				DescrBlocco = oApp.Tr(Me, 128661971377656250, "INSOLUTI")
			Case "F"
				DescrBlocco = oApp.Tr(Me, 128661971391562500, "FUORI FIDO")
			Case "R"
				DescrBlocco = oApp.Tr(Me, 128661971402968750, "R.D. SCADUTE")
			Case "B"
				DescrBlocco = oApp.Tr(Me, 128661971415000000, "FISSO")
			Case Else
				DescrBlocco = oApp.Tr(Me, 128661971425000000, "BLOCCO '|" & strTipo & "|' SCONOSCIUTO")
		End Select
	End Function
	
	''' <summary>
	''' Loads the VAT table into dttCiva on first use. A primary key on tb_codciva is set because
	''' Rows.Find needs one. A code with no row returns Nothing. If the loaded table is empty, the
	''' load repeats on every call.
	''' </summary>
	Public Overridable Function GetTabcivaRow(ByVal nCodCiva As Integer) As DataRow
		Try
			If dttCiva.Rows.Count = 0 Then
				oCldGsre.GetTabciva(Me.dttCiva)
				dttCiva.PrimaryKey = New DataColumn() {dttCiva.Columns("tb_codciva")}
			End If
			GetTabcivaRow = dttCiva.Rows.Find(nCodCiva)
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
			GetTabcivaRow = Nothing
		End Try
	End Function
	
	''' <summary>
	''' Same lazy load-and-find as GetTabcivaRow, loading per company through strDittaCorrente and
	''' keyed on tb_codcove.
	''' </summary>
	Public Overridable Function GetTabcoveRow(ByVal nCodCove As Integer) As DataRow
		Try
			If dttCove.Rows.Count = 0 Then
				oCldGsre.GetTabcove(strDittaCorrente, Me.dttCove)
				dttCove.PrimaryKey = New DataColumn() {dttCove.Columns("tb_codcove")}
			End If
			GetTabcoveRow = dttCove.Rows.Find(nCodCove)
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
			GetTabcoveRow = Nothing
		End Try
	End Function
	
	''' <summary>
	''' Same pattern as GetTabcoveRow, keyed on tb_codcena.
	''' </summary>
	Public Overridable Function GetTabcenaRow(ByVal nCodCena As Integer) As DataRow
		Try
			If dttCena.Rows.Count = 0 Then
				oCldGsre.GetTabcena(strDittaCorrente, Me.dttCena)
				dttCena.PrimaryKey = New DataColumn() {dttCena.Columns("tb_codcena")}
			End If
			GetTabcenaRow = dttCena.Rows.Find(nCodCena)
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
			GetTabcenaRow = Nothing
		End Try
	End Function
	
	''' <summary>
	''' Same pattern, keyed on tb_codmaga. GetMagazNegozio shares dttMaga and loads it the same way.
	''' </summary>
	Public Overridable Function GetTabmagaRow(ByVal nMagaz As Integer) As DataRow
		Try
			If dttMaga.Rows.Count = 0 Then
				oCldGsre.GetTabmaga(strDittaCorrente, Me.dttMaga)
				dttMaga.PrimaryKey = New DataColumn() {dttMaga.Columns("tb_codmaga")}
			End If
			GetTabmagaRow = dttMaga.Rows.Find(nMagaz)
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
			GetTabmagaRow = Nothing
		End Try
	End Function
	
	''' <summary>
	''' Returns every warehouse whose tb_codstab equals the given shop, or an empty array if none
	''' match. Select itself needs no key, but the key is set here so a later GetTabmagaRow on the
	''' same table can use Find.
	''' </summary>
	Public Overridable Function GetMagazNegozio(ByVal lNegozio As Integer) As DataRow()
		Dim pRows() As DataRow
		
		Try
			If dttMaga.Rows.Count = 0 Then
				Me.oCldGsre.GetTabmaga(strDittaCorrente, Me.dttMaga)
				dttMaga.PrimaryKey = New DataColumn() {dttMaga.Columns("tb_codmaga")}
			End If
			
			pRows = dttMaga.Select("tb_codstab = " & lNegozio)
			Return pRows
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
			Return Nothing
		End Try
	End Function
	
	''' <summary>
	''' Picks the warehouses for the document header from the first rows of dttNegozio and
	''' dttReparto. Both tables must already hold a row. If either is empty, the error path runs and
	''' Nothing is returned.
	''' </summary>
	Public Overridable Function GetMagazzinoPerTestata() As DataRow()
		Dim pRows() As DataRow
		
		Try
			pRows = GetMagazNegozio(NTSCInt(dttNegozio.Rows(0).Item("tb_codstab")))
			' A shop with a single warehouse keeps it, even when it is one of the department's own
			' warehouses.
			If pRows.Length > 1 Then
				' Drops the department's tb_codmagr and tb_codmagd. Example: shop 3 owns
				' warehouses 1, 2 and 5, and the department has codmagr 2 and codmagd 5, so only
				' warehouse 1 is returned. If every warehouse is excluded, the result is an empty
				' array.
				pRows = dttMaga.Select("tb_codstab = " & NTSCInt(dttNegozio.Rows(0).Item("tb_codstab")) & " AND tb_codmaga NOT IN (" & NTSCInt(dttReparto.Rows(0).Item("tb_codmagr")) & ", " & NTSCInt(dttReparto.Rows(0).Item("tb_codmagd")) & ")")
			End If
			
			Return pRows
			
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			End If
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
			Return Nothing
		End Try
	End Function
	
End Class
