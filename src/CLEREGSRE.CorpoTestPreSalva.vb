' Validates one detail row of a document before it is saved, running a fixed sequence of checks on
' the row at index nRow of the supplied table. A failing check raises a remote event with a
' translated message, usually followed by a SETFOCUS event naming the grid column, and returns
' False at once, so only the first problem found is reported. Several checks can be switched off
' through class-level flags. Three zero-value checks instead ask a yes/no question through a
' MSG_YESNO event, and its RetValue decides whether saving continues. Along the way the row itself
' can be changed: ec_ubicaz may be rewritten and ec_matric may be blanked.
Imports System
Imports System.Data
Imports System.Runtime.Remoting
Imports Microsoft.VisualBasic
Imports SytaVan.CLN__STD
Imports SytaVan.CLDUTISQ
Imports SytaVan.CLDBUSIN

Partial Public Class CLEREGSRE
    Inherits CLERECORE

#Region "OverRides & overloads per gestione righe kit Analitico"

    ''' <summary>
    ''' Returns True only when every check passes. dttCorpo is never reassigned here; only values in
    ''' its row are written. If an exception is reported as an event instead of rethrown, execution
    ''' leaves the Try without a Return, so the function yields the Boolean default False.
    ''' </summary>
    Public Overridable Function CorpoTestPreSalva(ByRef dttCorpo As DataTable, ByVal nRow As Integer) As Boolean

        Dim dtrCorpo As DataRow
        Dim dttDenom As New DataTable
        Dim strFlKit As String
        Dim strStatoSino As String
        Dim strCodice As String
        Dim curSomma As Decimal
        Dim curSomma2 As Decimal
        Dim evPrezzoZero As NTSEventArgs
        Dim evColliZero As NTSEventArgs
        Dim evQuantZero As NTSEventArgs

        Try

            ' nRow must be a valid index into dttCorpo.Rows; an out-of-range value raises inside
            ' the Try and ends in the Catch handler.
            dtrCorpo = dttCorpo.Rows(nRow)

            ' The kit flag and the two provision amounts are read once here and reused by the
            ' omaggi checks and the kit price check further down.
            strFlKit = dtrCorpo("ec_flkit").ToString
            curSomma = NTSCDec(dtrCorpo("ec_provv"))
            curSomma2 = NTSCDec(dtrCorpo("ec_provv2"))

            ' The article code is checked first, so every later message can quote it between the |
            ' markers.
            If dtrCorpo("ec_codart").ToString.Trim = "" Then

                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222089687500, _
                                    "Il codice articolo è un campo obbligatorio: indicarlo prima di salvare la riga")))
                Me.ThrowRemoteEvent(New NTSEventArgs("SETFOCUS", "grrighe.ec_codart"))
                Return False
            End If

            ' A warehouse code that converts to 0 counts as missing.
            If NTSCInt(dtrCorpo("ec_magaz")) = 0 Then

                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222089843750, _
                                    "Il codice magazzino è un campo obbligatorio: indicarlo prima di salvare la riga" _
                                     & " (articolo |" & dtrCorpo("ec_codart").ToString & "|)")))
                Me.ThrowRemoteEvent(New NTSEventArgs("SETFOCUS", "grrighe.ec_magaz"))
                Return False
            End If

            ' A second causale needs a second warehouse. Both operands of And are always
            ' evaluated, but both are plain reads, so the result is the same as with AndAlso.
            If NTSCInt(dtrCorpo("ec_causale2")) <> 0 And NTSCInt(dtrCorpo("ec_magaz2")) = 0 Then

                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128677702569218750, _
                                    "La causale di magazzino inserita movimenta 2 magazzini;" _
                                     & " inserire il codice del secondo magazzino sulla riga. (articolo |" _
                                     & dtrCorpo("ec_codart").ToString & "|)")))
                Me.ThrowRemoteEvent(New NTSEventArgs("SETFOCUS", "grrighe.ec_causale2"))
                Return False
            End If

            ' When the xxo_gestmatr flag is "S", a blank ec_nmatric blocks the save.
            If NTSCStr(dtrCorpo("xxo_gestmatr")) = "S" And _
            NTSCStr(dtrCorpo("ec_nmatric")).Trim = "" Then

                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129707677696159161, _
                                    "Gestione matricole obbligatoria per questo articolo. (|" _
                                     & dtrCorpo("ec_codart").ToString & "|)")))
                Me.ThrowRemoteEvent(New NTSEventArgs("SETFOCUS", "grrighe.ec_nmatric"))
                Return False
            End If

            ' Called on every row before the lot check, whether or not bDisabilitaCheckLotti is
            ' set. It receives nRow and the class table dttEc, not dttCorpo.
            ScaricaLottox(nRow, dttEc)

            If Not bDisabilitaCheckLotti Then
                If NTSCStr(dtrCorpo("xxo_geslotti")) = "S" And _
                NTSCInt(dtrCorpo("ec_lotto")) = 0 Then

                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128677705826250000, _
                                        "Gestione lotti obbligatoria per questo articolo. (|" _
                                         & dtrCorpo("ec_codart").ToString & "|)")))
                    Me.ThrowRemoteEvent(New NTSEventArgs("SETFOCUS", "grrighe.ec_lotto"))
                    Return False

                End If
            End If

            ' With location management "S", a blank ec_ubicaz is rejected. Otherwise the ElseIf
            ' runs, and an empty converted value is written back to the column as an empty string.
            If Not bDisabilitaCheckUbicaz Then
                If NTSCStr(dtrCorpo("xxo_gesubic")) = "S" And _
                NTSCStr(dtrCorpo("ec_ubicaz")).Trim = "" Then

                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128677707096093750, _
                                        "Gestione ubicazioni obbligatoria per questo articolo. (|" _
                                         & dtrCorpo("ec_codart").ToString & "|)")))
                    Me.ThrowRemoteEvent(New NTSEventArgs("SETFOCUS", "grrighe.ec_ubicaz"))
                    Return False
                ElseIf NTSCStr(dtrCorpo("ec_ubicaz")) = "" Then
                    dtrCorpo("ec_ubicaz") = ""
                End If
            End If

            ' Catches only an explicit "S". The second commesse check further down also rejects
            ' any other value except "N".
            If Not bDisabilitaCheckCommesse Then
                If NTSCStr(dtrCorpo("xxo_gescomm")) = "S" And _
                NTSCInt(dtrCorpo("ec_commeca")) = 0 Then

                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128740036816845000, _
                                        "Gestione commessa obbligatoria per questo articolo. (|" _
                                         & dtrCorpo("ec_codart").ToString & "|)")))
                    Me.ThrowRemoteEvent(New NTSEventArgs("SETFOCUS", "grrighe.ec_commeca"))
                    Return False

                End If
            End If

            ' Unless bModCAE is set, the causale is looked up in TABCAUM. A tb_testci value other
            ' than a single space requires a cost centre on the row, except for article code "D".
            ' If the lookup fails or returns no rows, the check is skipped.
            If Not bModCAE Then

                ' strCodice is reset before each ValCodiceDb call. dttDenom is shared between this
                ' lookup and the barcode lookup below.
                strCodice = ""

                If oCldGsre.ValCodiceDb(NTSCStr(dtrCorpo("ec_causale")), strDittaCorrente, _
                                        "TABCAUM", "N", strCodice, dttDenom, "", "", "") Then

                    If Not dttDenom.Rows.Count = 0 Then
                        If Not NTSCStr(dttDenom.Rows(0).Item("tb_testci")) = " " Then

                            If NTSCInt(dtrCorpo("ec_codcena")) = 0 And _
                            Not NTSCStr(dtrCorpo("ec_codart")) = "D" Then

                                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129174621067343750, _
                                                    "La causale prevede l'inserimento del centro CA sulla riga. (articolo |" _
                                                     & dtrCorpo("ec_codart").ToString & "|)")))
                                Return False

                            End If
                        End If
                    End If
                End If
            End If

            ' Runs only when the table has an ec_matric column. Rows with a blank ec_matric, a
            ' blank article or article "D" are left alone. Otherwise the barcode is looked up, and
            ' ec_matric is set to a single space when no barcode row is found or when the
            ' barcode's bc_codart differs from the row's article, compared case-insensitively. For
            ' example, a barcode of "abc" on an "ABC" row is kept, while one of "XYZ" is cleared.
            If dtrCorpo.Table.Columns.Contains("ec_matric") Then
                If NTSCStr(dtrCorpo("ec_matric")).Trim = "" OrElse _
                   NTSCStr(dtrCorpo("ec_codart")).Trim = "" OrElse _
                   NTSCStr(dtrCorpo("ec_codart")).Trim = "D" Then

                Else

                    strCodice = ""

                    ' The Boolean result is not tested here; the outcome depends only on the rows
                    ' left in dttDenom.
                    oCldGsre.ValCodiceDb(NTSCStr(dtrCorpo("ec_matric")), strDittaCorrente, "BARCODE", "S", strCodice, dttDenom, "", "", "")

                    If dttDenom.Rows.Count = 0 Then
                        dtrCorpo("ec_matric") = " "
                    ElseIf NTSCStr(dttDenom.Rows(0).Item("bc_codart")).ToUpper <> NTSCStr(dtrCorpo("ec_codart")).ToUpper Then
                        dtrCorpo("ec_matric") = " "
                    End If

                End If
            End If

            ' The VAT code is required only when both price and quantity are non-zero. For
            ' example, price 10 with quantity 0 passes without a VAT code.
            If NTSCInt(dtrCorpo("ec_codiva")) = 0 And _
            Not NTSCDec(dtrCorpo("ec_prezzo")) = 0 And _
            Not NTSCDec(dtrCorpo("ec_quant")) = 0 Then

                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222090000000, _
                                    "Il codice IVA è un campo obbligatorio: indicarlo prima di salvare la riga" _
                                     & " (articolo |" & dtrCorpo("ec_codart").ToString & "|)")))
                Me.ThrowRemoteEvent(New NTSEventArgs("SETFOCUS", "grrighe.ec_codiva"))
                Return False
            End If

            strStatoSino = dtrCorpo("ec_stasino").ToString

            ' ec_stasino selects extra rules; any value outside the two Case lists adds none.
            Select Case strStatoSino

                ' For rows that are not printed, at least one of quantity and price must be zero.
                ' Quantity 2 with price 0 passes, while quantity 2 with price 5 is rejected.
                Case "N", "B", "D"
                    If Not (NTSCDec(dtrCorpo("ec_quant")) = 0 Or _
                    NTSCDec(dtrCorpo("ec_prezzo")) = 0) Then

                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222090312500, _
                        "Una riga da non stampare deve contenere prezzo o quantità pari a 0.")))
                        Me.ThrowRemoteEvent(New NTSEventArgs("SETFOCUS", "grrighe.ec_quant"))
                        Return False
                    End If


                ' Gift and goods-discount rows. When bConsentiScontiSuOmaggi is set, only the two
                ' provisions must be zero; otherwise the six discounts must be zero too. No
                ' SETFOCUS event is sent for either message.
                Case "O", "M", "P"

                    If bConsentiScontiSuOmaggi Then
                        If Not curSomma = 0 Or Not curSomma2 = 0 Then

                            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130652745119670355, _
                                   "Una riga di omaggi/sconto merce deve contenere provvigioni pari a 0. (articolo |" _
                                     & dtrCorpo("ec_codart").ToString & "|)")))
                            Return False
                        End If

                    Else
                        If Not NTSCDec(dtrCorpo("ec_scont1")) = 0 _
                        OrElse Not NTSCDec(dtrCorpo("ec_scont2")) = 0 _
                        OrElse Not NTSCDec(dtrCorpo("ec_scont3")) = 0 _
                        OrElse Not NTSCDec(dtrCorpo("ec_scont4")) = 0 _
                        OrElse Not NTSCDec(dtrCorpo("ec_scont5")) = 0 _
                        OrElse Not NTSCDec(dtrCorpo("ec_scont6")) = 0 _
                        OrElse Not curSomma = 0 _
                        OrElse Not curSomma2 = 0 Then

                            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222090468750, _
                            "Una riga di omaggi/sconto merce deve contenere sconti e provvigioni pari a 0." _
                             & " (articolo |" & dtrCorpo("ec_codart").ToString & "|)")))
                            Return False
                        End If
                    End If

            End Select

            ' Rejects any gescomm value other than "N" when ec_commeca is 0. For example, a blank
            ' flag passes the earlier "S" test but fails here.
            If Not bDisabilitaCheckCommesse Then
                If Not NTSCStr(dtrCorpo("xxo_gescomm")) = "N" And _
                NTSCInt(dtrCorpo("ec_commeca")) = 0 Then

                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128717284677968750, _
                                        "Gestione commessa obbligatoria per questo articolo. (|" _
                                         & dtrCorpo("ec_codart").ToString & "|)")))
                    Me.ThrowRemoteEvent(New NTSEventArgs("SETFOCUS", "grrighe.ec_commeca"))
                    Return False
                End If
            End If

            ' Kit rows of type "A" or "T" must have a zero price. Focus goes to ec_prezzo when the
            ' header's et_scorpo is "N" and to ec_preziva otherwise, so dttEt must hold at least
            ' one row.
            If strFlKit = "A" Or strFlKit = "T" Then

                If Not NTSCDec(dtrCorpo("ec_prezzo")) = 0 Then

                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222091406250, _
                    "Sulle righe con articoli di tipo 'Kit analitico' o 'Componente sintetico', il Prezzo deve essere a zero. (articolo |" _
                     & dtrCorpo("ec_codart").ToString & "|)")))

                    If NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "N" Then

                        Me.ThrowRemoteEvent(New NTSEventArgs("SETFOCUS", "grrighe.ec_prezzo"))

                    Else

                        Me.ThrowRemoteEvent(New NTSEventArgs("SETFOCUS", "grrighe.ec_preziva"))

                    End If

                    Return False
                End If
            End If

            ' Only rows with ec_tiporiga "N" get the zero-price and zero-quantity questions and
            ' the three Test functions, in that order.
            If NTSCStr(dtrCorpo("ec_tiporiga")) = "N" Then

                'PREZZO ZERO SI NO
                If Not bDisabilitaMsgPrezzoZero Then

                    ' The empty Then branch lists the cases in which no question is asked. These
                    ' are a non-zero price, article "D", a non-printed row, a kit row,
                    ' bBloccoVisPrezzi, or an xxo_gift value other than "N". Only the Else branch
                    ' prompts.
                    If Not NTSCDec(dtrCorpo("ec_prezzo")) = 0 _
                    OrElse dtrCorpo("ec_codart").ToString = "D" _
                    OrElse dtrCorpo("ec_stasino").ToString = "N" _
                    OrElse dtrCorpo("ec_stasino").ToString = "B" _
                    OrElse dtrCorpo("ec_stasino").ToString = "D" _
                    OrElse strFlKit = "A" _
                    OrElse strFlKit = "T" _
                    OrElse bBloccoVisPrezzi _
                    OrElse NTSCStr(dtrCorpo("xxo_gift")) <> "N" Then

                    Else
                        evPrezzoZero = New NTSEventArgs("MSG_YESNO", _
                                            oApp.Tr(Me, 128551619211190000, _
                                                    "Confermi Prezzo uguale a zero per l'articolo |" _
                                                     & dtrCorpo("ec_codart").ToString & "|?"))
                        Me.ThrowRemoteEvent(evPrezzoZero)

                        ' Only the answer "NO" blocks the save; any other RetValue lets the row
                        ' continue to the next check.
                        If evPrezzoZero.RetValue = "NO" Then

                            ' Focus follows the same et_scorpo rule as the kit price check.
                            If NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "N" Then

                                Me.ThrowRemoteEvent(New NTSEventArgs("SETFOCUS", "grrighe.ec_prezzo"))

                            Else

                                Me.ThrowRemoteEvent(New NTSEventArgs("SETFOCUS", "grrighe.ec_preziva"))

                            End If

                            Return False


                        End If

                    End If
                End If

                'QUANTITA ZERO SI NO
                If Not bDisabilitaMsgQuantZero Then
                    ' When ec_umprz is "S", the zero question is about colli; otherwise it is
                    ' about quant. The same exemptions apply in both cases, without the kit,
                    ' price-block and gift conditions used for price.
                    If dtrCorpo("ec_umprz").ToString = "S" Then

                        If Not NTSCDec(dtrCorpo("ec_colli")) = 0 _
                        OrElse dtrCorpo("ec_codart").ToString = "D" _
                        OrElse dtrCorpo("ec_stasino").ToString = "N" _
                        OrElse dtrCorpo("ec_stasino").ToString = "B" _
                        OrElse dtrCorpo("ec_stasino").ToString = "D" _
                        Then

                        Else

                            evColliZero = New NTSEventArgs("MSG_YESNO", _
                                                oApp.Tr(Me, 128551624225654000, _
                                                        "Confermi colli uguali a zero per l'articolo |" _
                                                         & dtrCorpo("ec_codart").ToString & "|?"))
                            Me.ThrowRemoteEvent(evColliZero)
                            If evColliZero.RetValue = "NO" Then

                                Me.ThrowRemoteEvent(New NTSEventArgs("SETFOCUS", "grrighe.ec_colli"))
                                Return False
                            End If
                        End If

                    Else

                        If Not NTSCDec(dtrCorpo("ec_quant")) = 0 _
                        OrElse dtrCorpo("ec_codart").ToString = "D" _
                        OrElse dtrCorpo("ec_stasino").ToString = "N" _
                        OrElse dtrCorpo("ec_stasino").ToString = "B" _
                        OrElse dtrCorpo("ec_stasino").ToString = "D" _
                        Then

                        Else
                            evQuantZero = New NTSEventArgs("MSG_YESNO", _
                                                oApp.Tr(Me, 128551619192470000, _
                                                        "Confermi quantità uguale a zero per l'articolo |" _
                                                         & dtrCorpo("ec_codart").ToString & "|?"))
                            Me.ThrowRemoteEvent(evQuantZero)
                            If evQuantZero.RetValue = "NO" Then

                                Me.ThrowRemoteEvent(New NTSEventArgs("SETFOCUS", "grrighe.ec_quant"))
                                Return False

                            End If

                        End If
                    End If
                End If

                ' Each Test function receives the row. This method only stops on a False result
                ' and adds no message of its own.
                If Not TestScontoMax(dtrCorpo) Then
                    Return False
                End If

                If Not TestVariazioneListino(dtrCorpo) Then
                    Return False
                End If

                If Not TestListinoMinimo(dtrCorpo) Then
                    Return False
                End If

            End If

            ' A size is required when the size index is non-zero, ec_tctaglia is blank and the
            ' quantity is non-zero. Rows with zero quantity pass without a size.
            If Not NTSCInt(dtrCorpo("ec_tcindtagl")) = 0 And _
            NTSCStr(dtrCorpo("ec_tctaglia")).Trim = "" And _
            Not NTSCDec(dtrCorpo("ec_quant")) = 0 Then

                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129515914050170498, _
                                    "Per l'articolo |" _
                                     & NTSCStr(dtrCorpo("ec_codart")) & "| non è stata indicata la taglia.")))
                Me.ThrowRemoteEvent(New NTSEventArgs("SETFOCUS", "grrighe.ec_tctaglia"))
                Return False
            End If

            ' A net-price row (ec_flprznet "S") is rejected if any of the six discounts is
            ' non-zero; no focus event follows.
            If NTSCStr(dtrCorpo("ec_flprznet")) = "S" And _
            (Not NTSCDec(dtrCorpo("ec_scont1")) = 0 Or _
             Not NTSCDec(dtrCorpo("ec_scont2")) = 0 Or _
             Not NTSCDec(dtrCorpo("ec_scont3")) = 0 Or _
             Not NTSCDec(dtrCorpo("ec_scont4")) = 0 Or _
             Not NTSCDec(dtrCorpo("ec_scont5")) = 0 Or _
             Not NTSCDec(dtrCorpo("ec_scont6")) = 0) Then

                'lo sconto in riga deve essere zero

                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128517126976816000, _
                                    "Una riga a prezzo netto deve avere tutti gli sconti pari a 0.")))
                Return False
            End If

            Return True

        Catch ex As Exception

            ' GestErrorCallThrow decides whether the formatted error is rethrown to the caller as
            ' an NTSException or sent as an event, in which case the function returns False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try
    End Function

#End Region
End Class
