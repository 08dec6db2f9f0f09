' Supplies document-level helpers for the body grid and for pricing. It routes entity events and
' errors, builds the header discount multiplier from the first header row, and picks the customer
' price list. It also computes background colours for body rows and cells. AssegnaColoriGriglia
' adds integer backcolor_* columns to the row's table when they are missing, then asks
' ImpostaColoreCella first for a whole-row colour and, only when there is none, for each coloured
' column. While colouring it detaches the body column-change handlers and restores the row state
' and bHasChanges, so colouring never counts as a user edit. Every method handles exceptions the
' same way: GestErrorCallThrow decides whether to throw an NTSException or to raise the error as a
' remote event and return.
Imports System.Drawing
Imports SytaVan.CLN__STD
Imports SytaVan.CLDUTGEN
Imports SytaVan.CLN_STRI
Imports MSXML2
Imports SytaVan.CLN_NEXT
Imports TypeNext

Partial Public Class CLEREGSRE
    Inherits CLERECORE
    '-------------------------------------------------------------------------------------------------------
    ' Definizione dei campi
    '-------------------------------------------------------------------------------------------------------

    Public Overridable Sub GestisciEventiEntityMoca(ByVal sender As Object, ByRef e As NTSEventArgs)
        ' The incoming event is forwarded unchanged through ThrowRemoteEvent; only a failure while
        ' forwarding reaches the error branch.
        Try
            Me.ThrowRemoteEvent(e)
        Catch Exception As Exception
            ' When GestErrorCallThrow is true the formatted error goes back to the caller as an
            ' exception; otherwise it is raised as a remote event and the method returns normally.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exception, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Exception, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub
    '-------------------------------------------------------------------------------------------------------
    ' inizio mz108
    '-------------------------------------------------------------------------------------------------------
    Public Overridable Sub AnnullaRicaricaTesseraConResto(ByVal strTipoRk As String, ByVal lAnno As Integer, ByVal strSerie As String, ByVal lNumDoc As Integer)
        '-------------------------------------------------------------------------------------------------------
        ' fine mz108
        '-------------------------------------------------------------------------------------------------------
        Try

        Catch Exception As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exception, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Exception, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub
    '-------------------------------------------------------------------------------------------------------
    Public Overridable Sub CalcolaMoltiplicatoreScontiTestata()
        '-------------------------------------------------------------------------------------------------------
        Try
            ' The result is the product of (100 - discount) / 100 for the three header fields.
            ' With et_scont1 = 10, et_scont2 = 5 and et_scopag = 2 it gives 0.90 * 0.95 * 0.98 =
            ' 0.8379, and with all three at zero it gives 1. Row 0 of dttEt must exist; if it does
            ' not, the exception goes to the handler below.
            dMoltiplicatoreScontiTestata = (100 - NTSCDec(dttEt.Rows(0).Item("et_scont1"))) / 100 * (100 - NTSCDec(dttEt.Rows(0).Item("et_scont2"))) / 100 * (100 - NTSCDec(dttEt.Rows(0).Item("et_scopag"))) / 100
        Catch Exception As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exception, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Exception, Me, "", oApp.InfoError, "", False)))
                ' On the non-throwing path dMoltiplicatoreScontiTestata keeps whatever value it
                ' had before the call.
                Exit Sub
            End If
        End Try
    End Sub
    '-------------------------------------------------------------------------------------------------------
    Public Overridable Function CalcolaListinoCliente(ByVal lConto As Integer, ByVal lDestDiv As Integer) As Integer
        '-------------------------------------------------------------------------------------------------------
        Dim dttTbf As New DataTable
        Dim dtrRep As DataRow
        ' The price list is chosen in priority order: first the document type, then the
        ' department, then the customer or destination master data.
        Try
            ' se nel tipo documento è indicato il listino, uso questo
            oCldGsre.ValCodiceDb(NTSCStr(dttEt.Rows(0).Item("et_tipobf")), Me.strDittaCorrente, "TABTPBF", "N", "", dttTbf, "", "", "")
            ' The document type's list wins only when a TABTPBF record was found and its
            ' tb_resoclfor flag is "S". An unknown type or any other flag value falls through to
            ' the department rule.
            If dttTbf.Rows.Count > 0 AndAlso NTSCStr(dttTbf.Rows(0).Item("tb_resoclfor")) = "S" Then
                Return NTSCInt(dttTbf.Rows(0).Item("tb_tlistin"))
            End If

            ' dttReparto must already hold at least one row; if it is empty, this access throws
            ' and the error handling takes over.
            dtrRep = dttReparto.Rows(0)
            ' Only the value "R" takes the list from the department. Any other tb_flprelis value,
            ' blank included, delegates to the master-data lookup through the common object cast
            ' to CLELBMENU.
            If NTSCStr(dtrRep.Item("tb_flprelis")) = "R" Then
                'prende valore dal reparto
                Return NTSCInt(dtrRep.Item("tb_listino"))
            Else
                'prende il listino dall'anagrafica clienti/fornitori
                Return DirectCast(oCleComm, CLELBMENU).RitornaListinoDaAnagraDestdiv(Me.strDittaCorrente, lConto, lDestDiv)
            End If
        Catch Exception As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exception, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Exception, Me, "", oApp.InfoError, "", False)))
                ' On the non-throwing error path the function returns 0, the Integer default,
                ' which the caller cannot tell apart from a real list number 0.
                Exit Function
            End If
        End Try
    End Function
    Public Overridable Function AssegnaColoriGriglia(ByRef dtrT As DataRow) As Boolean
        ' The colours are computed only when IsBis() is true and a row was passed. Otherwise the
        ' function returns True without touching the row.
        If IsBis() AndAlso dtrT IsNot Nothing Then
        Else
            Return True
        End If
        Try
            ' The body change handlers are detached so that writing the backcolor values does not
            ' run BeforeColUpdate_CORPO or AfterColUpdate_CORPO. The Finally block re-attaches
            ' them on every exit path, including errors.
            RemoveHandler dttEc.ColumnChanging, AddressOf BeforeColUpdate_CORPO
            RemoveHandler dttEc.ColumnChanged, AddressOf AfterColUpdate_CORPO
            ' The row state and the global modified flag are saved before any write, so they can
            ' be restored once the colours are set.
            Dim RowState As DataRowState = dtrT.RowState
            Dim b As Boolean = Me.bHasChanges

            ' The colour columns are added to the row's own table the first time, as Integer ARGB
            ' values.
            If Not dtrT.Table.Columns.Contains("backcolor_row") Then
                dtrT.Table.Columns.Add("backcolor_row", GetType(Integer))
            End If
            ' The presence of backcolor_xxo_art62 stands for the whole group of cell columns, so
            ' these columns must always be added or removed together.
            If Not dtrT.Table.Columns.Contains("backcolor_xxo_art62") Then
                dtrT.Table.Columns.Add("backcolor_xxo_art62", GetType(Integer))
                dtrT.Table.Columns.Add("backcolor_ec_prezzo", GetType(Integer))
                dtrT.Table.Columns.Add("backcolor_ec_preziva", GetType(Integer))
                dtrT.Table.Columns.Add("backcolor_ec_tctaglia", GetType(Integer))
                dtrT.Table.Columns.Add("backcolor_ec_scont1", GetType(Integer))
                dtrT.Table.Columns.Add("backcolor_ec_scont2", GetType(Integer))
                dtrT.Table.Columns.Add("backcolor_ec_scont3", GetType(Integer))
                dtrT.Table.Columns.Add("backcolor_ec_scont4", GetType(Integer))
                dtrT.Table.Columns.Add("backcolor_ec_scont5", GetType(Integer))
                dtrT.Table.Columns.Add("backcolor_ec_scont6", GetType(Integer))
                dtrT.Table.Columns.Add("backcolor_ec_scontp", GetType(Integer))
                dtrT.Table.Columns.Add("backcolor_ec_scontv", GetType(Integer))
                dtrT.Table.Columns.Add("backcolor_ec_provv", GetType(Integer))
                dtrT.Table.Columns.Add("backcolor_ec_vprovv", GetType(Integer))
                dtrT.Table.Columns.Add("backcolor_ec_provv2", GetType(Integer))
                dtrT.Table.Columns.Add("backcolor_ec_vprovv2", GetType(Integer))
            End If
            ' -1 marks "no colour". It stays in place when the row-level check returns
            ' Transparent.
            dtrT.Item("backcolor_row") = -1
            Dim c As Color = Me.ImpostaColoreCella(dtrT, "")
            ' A row-level colour is copied to every cell column, so the per-cell checks are
            ' skipped and the row has one uniform colour.
            If Not c = Color.Transparent Then
                dtrT.Item("backcolor_row") = c.ToArgb
                dtrT.Item("backcolor_xxo_art62") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_prezzo") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_preziva") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_tctaglia") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_scont1") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_scont2") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_scont3") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_scont4") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_scont5") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_scont6") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_scontp") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_scontv") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_provv") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_vprovv") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_provv2") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_vprovv2") = dtrT.Item("backcolor_row")
            Else
                ' Without a row colour, every cell column first takes -1 from backcolor_row. Each
                ' column is then overridden only when its own check returns a real colour.
                dtrT.Item("backcolor_xxo_art62") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_prezzo") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_preziva") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_tctaglia") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_scont1") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_scont2") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_scont3") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_scont4") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_scont5") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_scont6") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_scontp") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_scontv") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_provv") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_vprovv") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_provv2") = dtrT.Item("backcolor_row")
                dtrT.Item("backcolor_ec_vprovv2") = dtrT.Item("backcolor_row")
                '
                c = Me.ImpostaColoreCella(dtrT, "xxo_art62")
                If Not c = Color.Transparent Then dtrT.Item("backcolor_xxo_art62") = c.ToArgb
                c = Me.ImpostaColoreCella(dtrT, "ec_prezzo")
                If Not c = Color.Transparent Then dtrT.Item("backcolor_ec_prezzo") = c.ToArgb
                c = Me.ImpostaColoreCella(dtrT, "ec_preziva")
                If Not c = Color.Transparent Then dtrT.Item("backcolor_ec_preziva") = c.ToArgb
                c = Me.ImpostaColoreCella(dtrT, "ec_tctaglia")
                If Not c = Color.Transparent Then dtrT.Item("backcolor_ec_tctaglia") = c.ToArgb
                c = Me.ImpostaColoreCella(dtrT, "ec_scont1")
                If Not c = Color.Transparent Then dtrT.Item("backcolor_ec_scont1") = c.ToArgb
                c = Me.ImpostaColoreCella(dtrT, "ec_scont2")
                If Not c = Color.Transparent Then dtrT.Item("backcolor_ec_scont2") = c.ToArgb
                c = Me.ImpostaColoreCella(dtrT, "ec_scont3")
                If Not c = Color.Transparent Then dtrT.Item("backcolor_ec_scont3") = c.ToArgb
                c = Me.ImpostaColoreCella(dtrT, "ec_scont4")
                If Not c = Color.Transparent Then dtrT.Item("backcolor_ec_scont4") = c.ToArgb
                c = Me.ImpostaColoreCella(dtrT, "ec_scont5")
                If Not c = Color.Transparent Then dtrT.Item("backcolor_ec_scont5") = c.ToArgb
                c = Me.ImpostaColoreCella(dtrT, "ec_scont6")
                If Not c = Color.Transparent Then dtrT.Item("backcolor_ec_scont6") = c.ToArgb
                c = Me.ImpostaColoreCella(dtrT, "ec_scontp")
                If Not c = Color.Transparent Then dtrT.Item("backcolor_ec_scontp") = c.ToArgb
                c = Me.ImpostaColoreCella(dtrT, "ec_scontv")
                If Not c = Color.Transparent Then dtrT.Item("backcolor_ec_scontv") = c.ToArgb
                '
                c = Me.ImpostaColoreCella(dtrT, "ec_provv")
                If Not c = Color.Transparent Then dtrT.Item("backcolor_ec_provv") = c.ToArgb
                c = Me.ImpostaColoreCella(dtrT, "ec_vprovv")
                If Not c = Color.Transparent Then dtrT.Item("backcolor_ec_vprovv") = c.ToArgb
                c = Me.ImpostaColoreCella(dtrT, "ec_provv2")
                If Not c = Color.Transparent Then dtrT.Item("backcolor_ec_provv2") = c.ToArgb
                c = Me.ImpostaColoreCella(dtrT, "ec_vprovv2")
                If Not c = Color.Transparent Then dtrT.Item("backcolor_ec_vprovv2") = c.ToArgb

            End If
            ' evita il messaggio di modificato
            If RowState = DataRowState.Unchanged Then dtrT.AcceptChanges()
            ' AcceptChanges is called only for a row that was Unchanged, so the colour writes do
            ' not leave it Modified. Rows already Added or Modified keep their state. bHasChanges
            ' is then restored to its saved value, so the form does not report unsaved edits.
            Me.bHasChanges = b

            Return True
        Catch Exception As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exception, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Exception, Me, "", oApp.InfoError, "", False)))
                ' On the non-throwing error path the function returns False, the Boolean default,
                ' while the handlers are still restored by Finally.
                Exit Function
            End If
        Finally
            AddHandler dttEc.ColumnChanging, AddressOf BeforeColUpdate_CORPO
            AddHandler dttEc.ColumnChanged, AddressOf AfterColUpdate_CORPO
        End Try
    End Function
    ''' <summary>
    ''' The checks run in a fixed order and the first match wins, so their order sets the priority
    ''' between colours. When strColonna is "", only the row-level checks can match: detail row
    ''' type, subtotal and the xxo_reso states. Every later check needs a specific column name and
    ''' yields Transparent for "".
    ''' </summary>
    Public Overridable Function ImpostaColoreCella(ByVal dtrEc As DataRow, ByVal strColonna As String) As Color
        Dim drF() As DataRow
        Try
            If dtrEc Is Nothing Then Return Color.Transparent

            ' codice articolo
            If strColonna = "xxo_art62" AndAlso NTSCStr(dtrEc(strColonna)).Trim <> "" Then
                ' For a non-blank xxo_art62, every CORPO row in the shared dataset is scanned. If
                ' any other non-blank code differs from this row's, the cell is Crimson. With
                ' codes A, A and B, all three rows are flagged; with codes A, A and blank, none
                ' is.
                Dim z As Integer
                For z = 0 To Me.dsShared.Tables("CORPO").Rows.Count - 1
                    If NTSCStr(Me.dsShared.Tables("CORPO").Rows(z).Item("xxo_art62")).Trim <> "" Then
                        If NTSCStr(Me.dsShared.Tables("CORPO").Rows(z).Item("xxo_art62")) <> NTSCStr(dtrEc(strColonna)) Then
                            Return Color.Crimson
                        End If
                    End If
                Next
            End If
            ' Rows of type "M" are green as a whole, ahead of all the cell checks.
            If NTSCStr(dtrEc("ec_tiporiga")) = "M" Then
                Return Color.LightGreen
            End If
            ' Subtotal rows are recognised by ec_codart "D" together with a description equal,
            ' ignoring case, to the translated "SubTotale" text.
            If NTSCStr(dtrEc("ec_codart")) = "D" AndAlso NTSCStr(dtrEc("ec_descr")).ToLower = oApp.Tr(Me, 129558234936718750, "SubTotale").ToLower Then
                Return Color.Gold
            End If
            ' The xxo_reso values "R" and "D" colour the whole row, Coral and Crimson
            ' respectively.
            If NTSCStr(dtrEc("xxo_reso")) = "R" Then
                Return Color.Coral
            End If
            If NTSCStr(dtrEc("xxo_reso")) = "D" Then
                Return Color.Crimson
            End If
            '------------------------------------------------------------------------------------------------------------------------
            ' prezzo mancante
            '------------------------------------------------------------------------------------------------------------------------
            If (strColonna = "ec_prezzo" OrElse strColonna = "ec_preziva") AndAlso (NTSCDec(dtrEc(strColonna)) = 0 AndAlso NTSCStr(dtrEc("ec_flkit")) <> "A") Then
                ' The price cell is flagged when the price is zero and the row's ec_flkit is not
                ' "A". A row linked to a kit through ec_ktriga is exempt only if the row in dttEc
                ' whose ec_riga equals ec_ktriga has ec_flkit "S". If that row is missing, the
                ' cell is still Red.
                If NTSCInt(dtrEc("ec_ktriga")) <> 0 Then
                    ' le righe che appartengono a un kit non vengono evidenziate
                    drF = dttEc.Select("ec_riga = " & NTSCInt(dtrEc("ec_ktriga")))
                    If drF.Length > 0 AndAlso NTSCStr(drF(0).Item("ec_flkit")) = "S" Then
                        Return Color.Transparent
                    End If
                End If
                ' Because this check comes first, a zero price stays Red even when ec_flprzmod
                ' marks the price as changed.
                Return Color.Red
            End If
            '------------------------------------------------------------------------------------------------------------------------
            ' sconti modificati
            '------------------------------------------------------------------------------------------------------------------------
            ' ec_scont1
            If strColonna = "ec_scont1" AndAlso NTSCStr(dtrEc("ec_flsc1mod")) = "S" Then Return Color.LightBlue
            ' ec_scont2
            If strColonna = "ec_scont2" AndAlso NTSCStr(dtrEc("ec_flsc2mod")) = "S" Then Return Color.LightBlue
            ' ec_scont3
            If strColonna = "ec_scont3" AndAlso NTSCStr(dtrEc("ec_flsc3mod")) = "S" Then Return Color.LightBlue
            ' ec_scont4
            If strColonna = "ec_scont4" AndAlso NTSCStr(dtrEc("ec_flsc4mod")) = "S" Then Return Color.LightBlue
            ' ec_scont5
            If strColonna = "ec_scont5" AndAlso NTSCStr(dtrEc("ec_flsc5mod")) = "S" Then Return Color.LightBlue
            ' ec_scont6
            If strColonna = "ec_scont6" AndAlso NTSCStr(dtrEc("ec_flsc6mod")) = "S" Then Return Color.LightBlue
            '------------------------------------------------------------------------------------------------------------------------
            ' sconti presenti
            '------------------------------------------------------------------------------------------------------------------------
            If (strColonna = "ec_scont1" OrElse _
                strColonna = "ec_scont2" OrElse _
                strColonna = "ec_scont3" OrElse _
                strColonna = "ec_scont4" OrElse _
                strColonna = "ec_scont5" OrElse _
                strColonna = "ec_scont6" OrElse _
                strColonna = "ec_scontp" OrElse _
                strColonna = "ec_scontv") AndAlso _
                (NTSCDec(dtrEc(strColonna)) > 0) Then
                ' A discount above zero is LimeGreen unless its modified flag already returned
                ' LightBlue above. ec_scontp and ec_scontv have no modified check here, so they
                ' can only be LimeGreen or uncoloured.
                Return Color.LimeGreen
            End If
            '------------------------------------------------------------------------------------------------------------------------
            ' taglia mancante
            '------------------------------------------------------------------------------------------------------------------------
            If strColonna = "ec_tctaglia" AndAlso _
               NTSCStr(dtrEc(strColonna)).Trim = "" AndAlso _
               NTSCInt(dtrEc("ec_tcindtagl")) <> 0 Then
                ' A blank size code counts as missing only when ec_tcindtagl is non-zero; with an
                ' index of zero a blank size is left uncoloured.
                Return Color.Red
            End If
            '
            ' prezzo modificato
            If (strColonna = "ec_prezzo" OrElse strColonna = "ec_preziva") AndAlso NTSCStr(dtrEc("ec_flprzmod")) = "S" Then Return Color.LightBlue

            ' provvigioni modificate
            If strColonna = "ec_provv" OrElse strColonna = "ec_vprovv" Then
                ' Both first-commission columns share the single flag ec_flprov1mod, so they are
                ' always highlighted together.
                If NTSCStr(dtrEc("ec_flprov1mod")) = "S" Then Return Color.LightBlue
            End If
            If strColonna = "ec_provv2" OrElse strColonna = "ec_vprovv2" Then
                ' In the same way, ec_provv2 and ec_vprovv2 both depend on ec_flprov2mod.
                If NTSCStr(dtrEc("ec_flprov2mod")) = "S" Then Return Color.LightBlue
            End If
        Catch Exception As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exception, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Exception, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
        ' Reached when no rule matched, and also after an error that was raised as an event
        ' instead of thrown, so the caller then sees "no colour".
        Return Color.Transparent
    End Function
End Class
