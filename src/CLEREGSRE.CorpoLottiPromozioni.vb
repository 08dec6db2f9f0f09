' Validates and normalizes values proposed for columns of body (CORPO) rows, with one handler per
' column that receives the DataColumnChangeEventArgs of the change and returns a Boolean. Handlers
' either rewrite e.ProposedValue, fill a companion description column such as xxo_coddivi or
' xxo_codtpro, or hand off to shared routines: ValCodiceDb and ValCodice for code lookups,
' dttPromo with RicalcolaScontoAnnullato for promotions that cancel discounts, and
' CheckCompatScontiPromo for the six discount columns. User messages go out through
' ThrowRemoteEvent rather than as exceptions. All handlers share one catch block, where
' GestErrorCallThrow chooses between throwing an NTSException and raising the formatted error as a
' remote event.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    '--- PROPERTY ---

    '------------------------------------------------------------------------------------------
    '------------------------------------------- EVENTI DATA --------------------------------
    '------------------------------------------------------------------------------------------
    Public Overridable Function BeforeColUpdate_CORPO_ec_coddivi(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        ' Checks the division code against TABDIVI and keeps xxo_coddivi in step with it.
        ' strCodiceRis is passed to ValCodiceDb and then written into xxo_coddivi, so if the
        ' lookup leaves it untouched the column receives an empty string.
        Dim strCodiceRis As String = ""

        Try
            'codice divisione
            If NTSCInt(e.ProposedValue) = 0 Then
                ' A code of 0 means no division: the companion column is blanked and the edit is
                ' accepted without any lookup.
                e.Row("xxo_coddivi") = ""
                Return True
            End If

            'controllo dati
            If oCldGsre.ValCodiceDb(NTSCStr(e.ProposedValue), strDittaCorrente, "TABDIVI", "N", strCodiceRis, Nothing, "", "", "") Then
                e.Row("xxo_coddivi") = strCodiceRis
            Else
                ' An unknown code only raises a message. e.ProposedValue is not reset and True is
                ' still returned, so the typed value is stored while xxo_coddivi keeps whatever it
                ' held before.
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129404394696339984, "Codice divisione CA '|" & e.ProposedValue.ToString & "|' non corretta")))
            End If

            Return True

        Catch ex As Exception
            ' When GestErrorCallThrow is false the error is only reported as a remote event, and
            ' the function then ends without a Return, which hands the caller the Boolean default
            ' False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' <summary>
    ''' Validates the promotion type code. With bModGPE set, standard promotions are refused
    ''' outright: a message is raised and the proposed value is forced to 0, while the handler still
    ''' returns True so that 0 is stored.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_codtpro(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean

        Try

            'promozioni advance
            If bModGPE Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129612407553475884, "Il modulo 'Gestione Punti Vendita Extended' attiva la gestione delle promozioni avanzate e non permette di usare le promozioni standard di Business.")))
                e.ProposedValue = 0
            Else
                ' Without an article the handler returns False at once, so no TABTPRO lookup runs
                ' and xxo_codtpro is not touched.
                If e.Row("ec_codart").ToString.Trim = "" Then
                    Return False
                Else
                    ' ValCodice looks the code up in TABTPRO and fills xxo_codtpro. On failure the
                    ' value read from e.Row is the code this edit would replace, and putting it
                    ' back as the proposed value keeps the old code in place.
                    If Not ValCodice(e, "TABTPRO", "xxo_codtpro", oApp.Tr(Me, 128517103606144000, "Codice promozione |" & NTSCStr(e.ProposedValue) & "| non corretto"), "N", Nothing) Then
                        e.ProposedValue = e.Row("ec_codtpro")
                    End If
                End If
            End If
            Return True

        Catch ex As Exception
            ' Same error routing as the other handlers: either an NTSException is thrown or the
            ' message is raised remotely and False is returned.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Normalizes the lot number on a body row. Three branches are tried in order: no article,
    ''' whitespace-only input, and numeric formatting, which runs only when bLottoNew is False. With
    ''' bLottoNew True any non-blank value passes unchanged.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_xxo_lottox(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim i As Integer
        Try

            ' A lot needs an article first. The value is cleared and a message raised, but True is
            ' returned so the blank is stored.
            If NTSCStr(e.Row("ec_codart")).Trim = "" Then
                'non può dare un numero lotto
                e.ProposedValue = ""
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129513889258401769, "Prima di indicare il lotto inserire il cod. articolo")))
                Return True

            ElseIf NTSCStr(e.ProposedValue).Trim = "" And Not NTSCStr(e.ProposedValue) = NTSCStr(e.ProposedValue).Trim Then
                e.ProposedValue = ""
                Return True
            ElseIf bLottoNew = False And Not NTSCStr(e.ProposedValue) = "" Then
                'controllo dati, un numero
                If NTSCStr(e.ProposedValue) <> "" Then
                    ' IsNumeric and the 0 to 999999999 range are the only checks before the integer conversion below.
                    If Not IsNumeric(e.ProposedValue) OrElse CDbl(e.ProposedValue) < 0 OrElse CDbl(e.ProposedValue) > 999999999 Then
                        ' Non-numeric or out-of-range input is reported, cleared and rejected with
                        ' False.
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129513977264885199, "Il codice lotto deve essere un numero compreso tra 0 e 999999999")))
                        e.ProposedValue = ""
                        Return False
                    End If
                End If

                'formatto il numero del lotto
                i = NTSCInt(e.ProposedValue)
                ' Pads to nine digits: 42 becomes "000000042", and 999999999 already fills the
                ' width, which is why it is the upper limit of the range check.
                e.ProposedValue = i.ToString("000000000")

                ' A lot equal to zero, typed as "0" or "000", is first formatted as "000000000"
                ' and then blanked here, so no lot is stored.
                If NTSCInt(e.ProposedValue) = 0 Then
                    e.ProposedValue = ""
                End If
            End If


            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Accepts any value for ec_codrepr1 with no checks. The handlers for ec_codrepr2 to
    ''' ec_codrepr6 below have the same body and differ only in the column they are bound to.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_codrepr1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Accepts any ec_codrepr2 value unchanged.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_codrepr2(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Accepts any ec_codrepr3 value unchanged.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_codrepr3(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Accepts any ec_codrepr4 value unchanged.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_codrepr4(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Accepts any ec_codrepr5 value unchanged.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_codrepr5(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Accepts any ec_codrepr6 value unchanged.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_codrepr6(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Looks the promotion up in dttPromo by tb_codrepr. If the first match has tb_flnosconti equal
    ''' to "S", the row is passed to RicalcolaScontoAnnullato. The code is read from
    ''' e.Row("ec_codrepr1out"), not from e.ProposedValue.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_codrepr1out(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim Righe() As DataRow
        Try
            ' NTSCInt turns the value into an integer before concatenation, so the filter is a
            ' numeric comparison such as "tb_codrepr = 5". A value that converts to 0 searches for
            ' code 0.
            Righe = dttPromo.Select("tb_codrepr = " & NTSCInt(e.Row("ec_codrepr1out")))
            ' No match means nothing is recalculated and the edit is accepted. When several rows
            ' match, only the first one is inspected.
            If Righe.Length > 0 Then
                If NTSCStr(Righe(0)("tb_flnosconti")) = "S" Then
                    RicalcolaScontoAnnullato(e.Row)
                End If
            End If

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Same lookup and recalculation as the ec_codrepr1out handler, driven by ec_codrepr2out.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_codrepr2out(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim Righe() As DataRow
        Try
            Righe = dttPromo.Select("tb_codrepr = " & NTSCInt(e.Row("ec_codrepr2out")))
            If Righe.Length > 0 Then
                If NTSCStr(Righe(0)("tb_flnosconti")) = "S" Then
                    RicalcolaScontoAnnullato(e.Row)
                End If
            End If

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Same lookup and recalculation, driven by ec_codrepr3out.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_codrepr3out(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim Righe() As DataRow
        Try
            Righe = dttPromo.Select("tb_codrepr = " & NTSCInt(e.Row("ec_codrepr3out")))
            If Righe.Length > 0 Then
                If NTSCStr(Righe(0)("tb_flnosconti")) = "S" Then
                    RicalcolaScontoAnnullato(e.Row)
                End If
            End If

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Same lookup and recalculation, driven by ec_codrepr4out.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_codrepr4out(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim Righe() As DataRow
        Try
            Righe = dttPromo.Select("tb_codrepr = " & NTSCInt(e.Row("ec_codrepr4out")))
            If Righe.Length > 0 Then
                If NTSCStr(Righe(0)("tb_flnosconti")) = "S" Then
                    RicalcolaScontoAnnullato(e.Row)
                End If
            End If

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Same lookup and recalculation, driven by ec_codrepr5out.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_codrepr5out(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim Righe() As DataRow
        Try
            Righe = dttPromo.Select("tb_codrepr = " & NTSCInt(e.Row("ec_codrepr5out")))
            If Righe.Length > 0 Then
                If NTSCStr(Righe(0)("tb_flnosconti")) = "S" Then
                    RicalcolaScontoAnnullato(e.Row)
                End If
            End If

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Same lookup and recalculation, driven by ec_codrepr6out. Any flag value other than "S",
    ''' including an empty one, leaves the row untouched.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_codrepr6out(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim Righe() As DataRow

        Try
            Righe = dttPromo.Select("tb_codrepr = " & NTSCInt(e.Row("ec_codrepr6out")))
            If Righe.Length > 0 Then
                If NTSCStr(Righe(0)("tb_flnosconti")) = "S" Then
                    RicalcolaScontoAnnullato(e.Row)
                End If
            End If

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Delegates the whole check for the first discount to CheckCompatScontiPromo, which receives
    ''' the event arguments unchanged and so can read or alter the proposed value itself.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_scont1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean

        Try
            CheckCompatScontiPromo(e)

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Second discount column, checked by the same CheckCompatScontiPromo call.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_scont2(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean


        Try
            CheckCompatScontiPromo(e)

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Third discount column, same compatibility check.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_scont3(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean

        Try
            CheckCompatScontiPromo(e)

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function


    ''' <summary>
    ''' Fourth discount column, same compatibility check.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_scont4(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean

        Try

            CheckCompatScontiPromo(e)

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Fifth discount column, same compatibility check.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_scont5(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean

        Try

            CheckCompatScontiPromo(e)

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Sixth discount column. Each of the six slots runs the same check, so a discount edited in
    ''' any position is treated alike.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_scont6(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean

        Try
            CheckCompatScontiPromo(e)

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function


End Class
