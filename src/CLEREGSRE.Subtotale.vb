Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    ''' <summary>
    ''' Adds one component row to dttEc for a kit parent row and saves it with RecordSalva. It
    ''' returns False when the component's main unit of measure differs from the one on the row. On
    ''' a non-thrown error it returns the default False after raising the error as an event.
    ''' </summary>
    Public Overridable Function ScriviRigaKit(ByRef dtrKit As DataRow, ByRef dtrPadre As DataRow) As Boolean

        Dim strError As String = ""
        Dim dNewColli As Decimal = 0

        Try


            dttEc.Rows.Add(dttEc.NewRow)
            With dttEc.Rows(dttEc.Rows.Count - 1)

                .Item("codditt") = "."
                .Item("codditt") = strDittaCorrente

                .Item("ec_codart") = dtrKit.Item("ak_codfigli").ToString
                ' A parent flagged "A" gives its components "B". Any other parent flag gives "T".
                .Item("ec_flkit") = IIf(dtrPadre.Item("ec_flkit").ToString = "A", "B", "T")
                .Item("ec_ktriga") = CLN__STD.NTSCInt(dtrPadre.Item("ec_riga"))
                If dtrKit.Item("ak_codfigli").ToString = "D" Then .Item("ec_descr") = CLN__STD.NTSCStr(dtrKit.Item("ak_desfigli"))
                If dtrPadre.Item("ec_flkit").ToString = "A" Then .Item("ec_codtpro") = CLN__STD.NTSCInt(dtrPadre.Item("ec_codtpro"))
                .Item("ec_unmis") = CLN__STD.NTSCStr(dtrKit.Item("ak_unmis"))
                ' The new row's ec_ump, as it stands after ec_codart and ec_unmis are set, is
                ' compared case-insensitively with the unit recorded on the kit component. On a
                ' mismatch the row is deleted, and the AcceptChanges in Finally removes it for
                ' good.
                If .Item("ec_ump").ToString.ToUpper <> CLN__STD.NTSCStr(dtrKit.Item("ak_ump")).ToUpper Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128553323999837500, "Unità di misura principale '|" & CLN__STD.NTSCStr(dtrKit.Item("ak_ump")) & "|' indicata nel componente kit '|" & dtrKit.Item("ak_codfigli").ToString & "|' differisce da quella indicata sulla sua anagrafica.")))
                    .Delete()
                    Return False
                End If
                ' The component quantity is per unit of parent, so ak_quant 2 and parent ec_quant
                ' 3 give 6.
                .Item("ec_quant") = CLN__STD.NTSCDec(dtrKit.Item("ak_quant")) * CLN__STD.NTSCDec(dtrPadre.Item("ec_quant"))

                'NUOVA GESTIONE PER CALCOLO COLLI
                If oCleComm.ConvQuantUM(strDittaCorrente, .Item("ec_codart").ToString, .Item("ec_ump").ToString, CLN__STD.NTSCDec(.Item("ec_quant")), CLN__STD.NTSCDec(.Item("ec_misura1")), CLN__STD.NTSCDec(.Item("ec_misura2")), CLN__STD.NTSCDec(.Item("ec_misura3")), .Item("ec_unmis").ToString, dNewColli, strError, oApp.NDecQta, ".", ".", -1, ".", -1, ".", ".") = True Then
                    ' The flag is raised only around the ec_colli write. The Catch block also
                    ' clears it, so an exception cannot leave it set.
                    Me.bInValidazQuant = True
                    .Item("ec_colli") = dNewColli
                    Me.bInValidazQuant = False
                    ' A conversion that succeeds can still return a message, which is passed on as
                    ' an event without stopping the row.
                    If strError <> "" Then ThrowRemoteEvent(New NTSEventArgs("", strError))
                End If
                'NUOVA GESTIONE PER CALCOLO COLLI


                If dtrPadre.Item("ec_flkit").ToString = "S" Then
                    ' When the parent is flagged "S", the price stays on the parent and every
                    ' price, discount and commission field of the component is zeroed. Otherwise,
                    ' from 65, the parent's fields are zeroed and the price is left to the
                    ' components.
                    .Item("ec_preziva") = 0
                    .Item("ec_prezzo") = 0
                    .Item("ec_prelist") = 0
                    .Item("ec_flprznet") = "N"
                    .Item("ec_scont1") = 0
                    .Item("ec_scont2") = 0
                    .Item("ec_scont3") = 0
                    .Item("ec_scont4") = 0
                    .Item("ec_scont5") = 0
                    .Item("ec_scont6") = 0
                    .Item("ec_provv") = 0
                    .Item("ec_provv2") = 0
                    .Item("ec_vprovv") = 0
                    .Item("ec_vprovv2") = 0
                    .Item("ec_codtpro") = 0
                    .Item("ec_flstat") = "N"
                Else
                    dtrPadre.Item("ec_preziva") = 0
                    dtrPadre.Item("ec_prezzo") = 0
                    dtrPadre.Item("ec_prelist") = 0
                    dtrPadre.Item("ec_flprznet") = "N"
                    dtrPadre.Item("ec_scont1") = 0
                    dtrPadre.Item("ec_scont2") = 0
                    dtrPadre.Item("ec_scont3") = 0
                    dtrPadre.Item("ec_scont4") = 0
                    dtrPadre.Item("ec_scont5") = 0
                    dtrPadre.Item("ec_scont6") = 0
                    dtrPadre.Item("ec_provv") = 0
                    dtrPadre.Item("ec_provv2") = 0
                    dtrPadre.Item("ec_vprovv") = 0
                    dtrPadre.Item("ec_vprovv2") = 0
                    dtrPadre.Item("ec_codtpro") = 0
                    dtrPadre.Item("ec_flstat") = "N"
                End If

                ' Commercial conditions are recalculated only for a row priced in its price unit
                ' (ec_umprz "S") whose parent does not hold the price.
                If .Item("ec_umprz").ToString = "S" And dtrPadre.Item("ec_flkit").ToString <> "S" Then

                    SettaCondCommerciali(True, False, False, dttEc.Rows(dttEc.Rows.Count - 1), 0, 0, 0, False)

                End If

            End With

            RecordSalva(dttEc.Rows.Count - 1, False, Nothing)

            Return True

        Catch Err As Exception
            Me.bInValidazQuant = False
            dttEc.Rows(dttEc.Rows.Count - 1).Delete()
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError)))
        Finally

            ' AcceptChanges runs on every exit, including the Return False at 33. Rows deleted at
            ' 32 or 97 are therefore removed from dttEc instead of remaining as pending deletions.
            dttEc.AcceptChanges()

        End Try

    End Function



    ''' <summary>
    ''' Appends a zero-quantity description row ("D") that carries the header total as its price.
    ''' Example: xx_totimpon 100 and xx_totiva 22 give ec_preziva 122 for a VAT-included document
    ''' (et_scorpo "S"). Otherwise ec_prezzo is 100.
    ''' </summary>
    Public Overridable Function Subtotale() As Boolean

        Try

            dttEc.Rows.Add()
            With dttEc.Rows(dttEc.Rows.Count - 1)
                .Item("codditt") = "."
                .Item("codditt") = strDittaCorrente
                .Item("ec_codart") = "D"
                .Item("ec_descr") = oApp.Tr(Me, 129409467098432068, "Subtotale")
                .Item("ec_quant") = 0
                If CLN__STD.NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "S" Then
                    .Item("ec_preziva") = CLN__STD.NTSCDec(dttEt.Rows(0).Item("xx_totimpon")) + CLN__STD.NTSCDec(dttEt.Rows(0).Item("xx_totiva"))
                Else
                    .Item("ec_prezzo") = CLN__STD.NTSCDec(dttEt.Rows(0).Item("xx_totimpon"))
                End If
            End With
            Return True
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError)))
        End Try

    End Function

    Public Overridable Function CancellaSubTotale(ByVal nRow As Integer) As Boolean

        Dim dttAppo() As DataRow
        Dim oEvent As NTSEventArgs

        Try

            ' Subtotal rows are recognised by code "D", quantity 0 and the translated "Subtotale"
            ' text. Only those with ec_riga above nRow are chosen, since only they could include
            ' the deleted row.
            dttAppo = dttEc.Select("ec_codart = 'D' AND ec_quant = 0 AND ec_descr = " & CStrSQL(oApp.Tr(Me, 129560557175468750, "Subtotale")) & " AND ec_riga > " & nRow)
            If dttAppo.Length = 0 Then Return True
            oEvent = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129409557865455738, "Sono presenti delle righe di subtotale che comprendevano la riga cancellata." & vbCrLf & "Si desidera cancellare anche queste righe di subtotale?"))
            ThrowRemoteEvent(oEvent)
            ' Matching rows are deleted only when the user answers YES, and the deletions are
            ' committed at once with AcceptChanges.
            If oEvent.RetValue = "YES" Then
                Dim nIdx As Integer
                For nIdx = 0 To dttAppo.Length - 1
                    dttAppo(nIdx).Delete()
                Next
                dttEc.AcceptChanges()
            End If

        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError)))
        End Try

    End Function

    Public Overridable Function GetListino(ByVal nList As Integer) As DataTable

        Try

            ' dttList acts as a one-entry cache. The table is reloaded only when its first row
            ' belongs to a different list code.
            If dttList.Rows.Count > 0 Then
                If CLN__STD.NTSCInt(dttList.Rows(0).Item("tb_codlist")) = nList Then Return dttList
            End If
            ' The return value of ValCodiceDb is not checked, so dttList is returned as the lookup
            ' left it.
            oCldGsre.ValCodiceDb(CLN__STD.NTSCStr(nList), strDittaCorrente, "TABLIST", "N", "", dttList, "", "", "")
            Return dttList

        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError)))
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Proposes a location only for articles managed by location (ar_gesubic "S"), padded with "-"
    ''' to 12 characters. Example: "A1" becomes "A1----------".
    ''' </summary>
    Public Overridable Function PropostaUbicazione(ByVal strProgramma As String, ByVal strTipoRk As String, ByVal strStatus As String, ByVal strArtico As String, ByVal lFase As Integer, ByVal lMaga As Integer, ByVal strUbicOrd As String, ByRef strUbic As String) As Boolean

        Dim dttAppo As DataTable = New DataTable
        Dim dttTabma As DataRow

        Try

            If CLN__STD.NTSCStr(dttArti.Rows(0).Item("ar_gesubic")) = "S" Then
                ' A location given by the order takes priority over every other source.
                If strUbicOrd.Trim <> "" Then
                    strUbic = strUbicOrd.PadRight(12, "-"c)
                Else
                    If Not bPropUbicazNonUsareSoloArtico Then
                        strUbic = CLN__STD.NTSCStr(dttArti.Rows(0).Item("ar_ubicaz")).Trim.PadRight(12, "-"c)
                    Else
                        ' When the flag is set, the lookup order is the article-and-warehouse
                        ' record (am_ubicaz), then the article's ar_ubicaz, then the warehouse
                        ' default tb_dubicaz. If the lookup fails, strUbic keeps the caller's
                        ' value.
                        If oCldGsre.ValCodiceDb(CLN__STD.NTSCStr(lMaga), strDittaCorrente, "ARTMAGA", "N", "", dttAppo, strArtico, CLN__STD.NTSCStr(lFase), "") Then
                            strUbic = CLN__STD.NTSCStr(dttAppo.Rows(0).Item("am_ubicaz")).Trim.PadRight(12, "-"c)
                        End If
                        If strUbic.Trim = "" Then
                            strUbic = CLN__STD.NTSCStr(dttArti.Rows(0).Item("ar_ubicaz")).Trim.PadRight(12, "-"c)
                        End If

                        dttTabma = GetTabmagaRow(lMaga)

                        ' An empty source padded to twelve dashes still passes a plain Trim.
                        ' Trimming the dashes as well is what lets the warehouse default replace
                        ' it.
                        If strUbic.Trim.Trim("-"c) = "" Then strUbic = CLN__STD.NTSCStr(dttTabma.Item("tb_dubicaz")).Trim.PadRight(12, "-"c)
                    End If
                End If
            Else
                strUbic = ""
            End If
            ' A result made only of padding is returned as an empty string.
            If strUbic = "".PadRight(12, "-"c) Then strUbic = ""

            Return True
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError)))
        End Try
    End Function

    Public Overridable Function ApplicaValSuTutteRighe(ByVal strNomeCampo As String, ByVal strValCampo As String, ByVal strDescr As String) As Boolean

        Dim dttAppo() As DataRow
        Dim nIdx As Integer
        Dim oEvent As NTSEventArgs

        Try

            Select Case strNomeCampo
                Case "ec_magaz", "ec_magaz2", "ec_causale" 'Filtro righe reso
                    ' For the warehouse and cause fields, rows marked R or D in xxo_reso are
                    ' excluded. Both filters skip subtotal rows and description rows with
                    ' ec_codrepr1out 0 and a negative price.
                    dttAppo = dttEc.Select("ISNULL(xxo_reso, ' ') NOT IN ('R', 'D') AND NOT (ec_codart = 'D' AND (ec_descr = 'SubTotale' OR (ec_codrepr1out = 0 AND (ec_prezzo < 0 OR ec_preziva < 0))))")
                Case Else
                    dttAppo = dttEc.Select("NOT (ec_codart = 'D' AND (ec_descr = 'SubTotale' OR (ec_codrepr1out = 0 AND (ec_prezzo < 0 OR ec_preziva < 0))))")
            End Select

            ' Each row is compared with the one before it. The user is asked only when the values
            ' on the rows differ. With zero or one row, or when every value is equal, the value is
            ' applied without asking.
            For nIdx = 1 To dttAppo.Length - 1
                If CLN__STD.NTSCStr(dttAppo(nIdx).Item(strNomeCampo)) <> CLN__STD.NTSCStr(dttAppo(nIdx - 1).Item(strNomeCampo)) Then
                    oEvent = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128740035682583000, "Modificare |" & strDescr & "| su tutte le righe di questo documento?"))
                    ThrowRemoteEvent(oEvent)
                    ' Any answer other than YES leaves every row unchanged and still returns True.
                    If oEvent.RetValue <> "YES" Then Return True
                    Exit For
                End If
            Next
            For nIdx = 0 To dttAppo.Length - 1
                dttAppo(nIdx).Item(strNomeCampo) = strValCampo
            Next
            Return True

        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError)))
        End Try

    End Function
    Public Overridable Function SettaTipoBFFromContoETipoRk(ByVal strTipoRk As String, ByVal lConto As Integer) As Boolean

        Dim dttTipoBF As DataTable = New DataTable

        Try

            ' Returns False both when the lookup fails and, at 271, when no document type is
            ' defined for this row type and account.
            If oCldGsre.GetTipoBFFromContoETipoRk(Me.strDittaCorrente, strTipoRk, lConto, dttTipoBF) = False Then Return False

            If dttTipoBF.Rows.Count > 0 Then

                If CLN__STD.NTSCInt(dttTipoBF.Rows(0).Item("tkt_tipobf")) <> CLN__STD.NTSCInt(dttEt.Rows(0).Item("et_tipobf")) Then
                    ' bNoMsgTpbf is raised only around the write to et_tipobf. The header is
                    ' touched only when the value really changes.
                    bNoMsgTpbf = True
                    dttEt.Rows(0).Item("et_tipobf") = CLN__STD.NTSCInt(dttTipoBF.Rows(0).Item("tkt_tipobf"))
                    bNoMsgTpbf = False
                End If

                Return True

            Else

                Return False

            End If

        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError)))
        End Try

    End Function
    Public Overridable Function SogliaMassimaContanti(ByVal dContanti As Decimal, ByVal dttPaga As DataTable) As Boolean

        Try

            ' The check only warns and never blocks. It warns for cash payments ("C") when a
            ' positive limit is set and the amount reaches it, so a limit of 1000 and an amount of
            ' 1000 raise the message. dttPaga must have a row.
            If dMaxContanti > 0 AndAlso dMaxContanti <= dContanti AndAlso CLN__STD.NTSCStr(dttPaga.Rows(0).Item("tb_tipincecr")) = "C" Then
                ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 129877642364844157, "ATTENZIONE!" & vbCrLf & "Il pagamento in contanti sta superando la soglia massima consentita di |" & dMaxContanti & "|.")))
            End If

            Return True

        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError)))
        End Try

    End Function

    ''' <summary>
    ''' Caps a prepaid-card payment ("T") at the card's residual. Example: a payment of 50 with
    ''' residual 30 returns 30. Other payment types return the amount unchanged, and a missing card
    ''' returns 0.
    ''' </summary>
    Public Overridable Function SuperamentoPagamentoTesseraPrepagata(ByVal dPagamento As Decimal, ByVal dttPaga As DataTable) As Decimal

        Try

            If dttPaga.Rows.Count = 0 OrElse CLN__STD.NTSCStr(dttPaga.Rows(0).Item("tb_tipincecr")) <> "T" Then Return dPagamento
            If dttTessera Is Nothing OrElse dttTessera.Rows.Count = 0 Then Return 0

            If dPagamento > CLN__STD.NTSCDec(dttTessera.Rows(0).Item("xx_residuo")) Then
                Return CLN__STD.NTSCDec(dttTessera.Rows(0).Item("xx_residuo"))
            Else
                Return dPagamento
            End If

        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError)))
        End Try

        ' Reached only after an error raised as an event, so the unchanged amount is returned.
        Return dPagamento

    End Function

End Class
