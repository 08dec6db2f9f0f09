' Validates and propagates edits to the header row of a document before each column change is
' committed; the header lives in dttEt and the body rows in dttEc. Each BeforeColUpdate_TESTA_
' handler receives the pending change in e, looks codes up through ValCodice or
' oCldGsre.ValCodiceDb, and corrects e.ProposedValue or related header columns. Many handlers then
' copy the accepted value to every body row through ApplicaValSuTutteRighe, which gets a
' translated label for its prompt. A True result accepts the change. An invalid code is either
' reverted with a False result, or replaced with a blank and notified through ThrowRemoteEvent.
' Every handler sends exceptions through the same GestErrorCallThrow branch.
Imports System
Imports System.data
Imports Microsoft.VisualBasic
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLDCOMUN
Imports SytaVan.CLDAZIE
Imports SytaVan.CLDJOBREP
Imports SytaVan.CLDMODEL
Imports SytaVan.CLDMAGAZ

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    '**********************************************
    ' Dichiarazione DataControl Mappatura Dinamica
    '**********************************************

	Public Overridable Function BeforeColUpdate_TESTA_et_commeca(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        ' dttAzi receives the row found by ValCodice and dttSttCom the subcommessa lookup; both
        ' are emptied in Finally whichever path exits.
        Dim dttAzi As New DataTable
        Dim dttSttCom As New DataTable
        Try
            'verifico l'esistenza del codice commessa generale nel db
            If Not ValCodice(e, "COMMESS", "xx_commeca", oApp.Tr(Me, 128740035836505000, "Codice commessa |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", dttAzi) Then
                ' An unknown commessa rejects the change before any subcommessa or body row is
                ' touched.
                BeforeColUpdate_TESTA_et_commeca = False
                Exit Function
            End If
            'verifico se ho messo la commessa per mettere o togliere la commessa nelle sottocommesse
            If NTSCInt(e.ProposedValue) <> 0 Then
                ' Runs only when a commessa is being set and a subcommessa already exists, so the
                ' existing subcommessa can be checked against the new commessa.
                If NTSCStr(e.Row("et_subcommeca")).Trim <> "" Then
                    ' Passes the proposed commessa as the filter, so dttSttCom stays empty when
                    ' the subcommessa belongs to a different commessa. In that case it is blanked
                    ' to a single space, the value used for "no subcommessa".
                    oCldGsre.ValCodiceDb(NTSCStr(e.Row("et_subcommeca")), strDittaCorrente, "SUBCOMM", "S", "", dttSttCom, e.ProposedValue.ToString, "", "")
                    If dttSttCom.Rows.Count = 0 Then
                        'la subcommessa non è valida per la commessa generale impostata
                        e.Row("et_subcommeca") = " "
                    End If
                    dttSttCom.Clear()
                End If
            End If
            ' Example: setting commessa 12 copies 12 to ec_commeca on the body rows. Setting 0
            ' does not propagate, but it blanks the subcommessa, because a subcommessa cannot
            ' stand without its commessa.
            If NTSCInt(e.ProposedValue) > 0 Then
                ApplicaValSuTutteRighe("ec_commeca", NTSCStr(e.ProposedValue), oApp.Tr(Me, 129737091295474874, "il Codice commessa"))
            Else
                e.Row("et_subcommeca") = " "
            End If
            BeforeColUpdate_TESTA_et_commeca = True
        Catch Err As Exception
            ' When GestErrorCallThrow is false the error is only reported, and the function
            ' returns False, the Boolean default, because the assignment of True was skipped. The
            ' same pattern closes every handler below.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            dttAzi.Clear()
            dttSttCom.Clear()
        End Try
	End Function

    ''' <summary>
    ''' Normalises the subcommessa to a single space when empty, then checks it against et_commeca
    ''' of the same row.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_subcommeca(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Dim dttCodice As New DataTable
        Try
            'controllo esistenza del codice sottocommessa generale nel db 
            If NTSCStr(e.ProposedValue) = "" Then e.ProposedValue = " "
            ' Example: "" becomes " " and skips the lookup, while "A1" is looked up with the row's
            ' current commessa as the filter.
            If NTSCStr(e.ProposedValue) <> " " Then
                'verifico che il codice inserito sia valido
                oCldGsre.ValCodiceDb(NTSCStr(e.ProposedValue), strDittaCorrente, "SUBCOMM", "S", "", dttCodice, e.Row("et_commeca").ToString, "", "")
                ' An unknown code is not rejected. It is replaced with a blank and a message is
                ' sent, so the handler still returns True and the blank reaches the body rows.
                If dttCodice.Rows.Count = 0 Then
                    'la sottocommessa non è valida o non appartiene alla commessa selezionata per la ditta corrente
                    e.ProposedValue = " "
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128547937874934000, "Codice sottocommessa inesistente")))
                End If
            End If
            ' Propagation happens only when the body has rows.
            If dttEc.Rows.Count > 0 Then
                ApplicaValSuTutteRighe("ec_subcommeca", NTSCStr(e.ProposedValue), oApp.Tr(Me, 129737091669884645, "la subcommessa"))
            End If
            BeforeColUpdate_TESTA_et_subcommeca = True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            dttCodice.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored header dates rather than e.ProposedValue. If the payment date equals either
    ''' et_datpar or et_datcom, it is realigned to et_datcom. Example: a payment date equal to
    ''' et_datpar becomes a copy of et_datcom. A payment date that matches neither is left as
    ''' entered.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_datpar(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Try
            'se la data pagamento coincide con la data parificazione o con la data commerciale, la riporto alla data commerciale
            If NTSCDate(dttEt.Rows(0)("et_datapag")) = NTSCDate(dttEt.Rows(0)("et_datpar")) Or NTSCDate(dttEt.Rows(0)("et_datapag")) = NTSCDate(dttEt.Rows(0)("et_datcom")) Then
                ' The date is written back as its short-date string, so the DataRow converts it to
                ' the column type.
                dttEt.Rows(0)("et_datapag") = NTSCDate(dttEt.Rows(0)("et_datcom")).ToShortDateString
            End If

            BeforeColUpdate_TESTA_et_datpar = True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
	End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_coddivi(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Try
            'verificare l'esistenza della divisione di CA
            Me.ValCodice(e, "DIVI", "xx_coddivi", oApp.Tr(Me, 129270278684816250, "Codice divisione C/A |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", Nothing)

            ' The ValCodice result is not tested, so the method continues even after an invalid
            ' division. The prompt appears only when the value really changes and the body has
            ' rows.
            If NTSCInt(e.ProposedValue) <> NTSCInt(e.Row("et_coddivi")) And dttEc.Rows.Count <> 0 Then
                Dim riga As DataRow
                Dim evento As NTSEventArgs
                evento = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129270320391808437, "La divisione di CA nella testata è cambiato." & vbCrLf & "Applicare la modifica anche alle righe del corpo?"))
                Me.ThrowRemoteEvent(evento)
                ' Only a YES answer rewrites ec_coddivi on every body row.
                If evento.RetValue = "YES" Then
                    For Each riga In dttEc.Rows
                        ' AcceptChanges right after the assignment sets each row's RowState back
                        ' to Unchanged, so the new division is not tracked as a pending
                        ' modification of that row.
                        riga("ec_coddivi") = NTSCInt(e.ProposedValue) : riga.AcceptChanges()
                    Next
                End If
            End If

            BeforeColUpdate_TESTA_et_coddivi = True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_codcli(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Dim DesCliFor As String = ""
        Try
            'l'utente ha tolto il cliente / fornitore: non effettuo la verifica 
            If NTSCInt(e.ProposedValue) = 0 Then
                ' Clearing the customer also clears its searchable description, and the change is
                ' accepted with no lookup.
                e.Row("xx_codcli") = ""
                BeforeColUpdate_TESTA_et_codcli = True : Exit Function
            End If
            'verificare l'esistenza del codice del cliente C/A
            If Not oCldGsre.ValCodiceDb(NTSCInt(e.ProposedValue).ToString, strDittaCorrente, "ANAGRACF", "N", DesCliFor, Nothing, "", "", "") Then
                ' On an unknown code the message is sent, the proposed value is restored to the
                ' current et_codcli, and False is returned.
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129228204070185546, "Codice cliente C/A '|" & e.ProposedValue.ToString & "|' non corretto")))
                e.ProposedValue = e.Row("et_codcli").ToString
                BeforeColUpdate_TESTA_et_codcli = False : Exit Function
            Else
                'riempio il campo di modo che possa essere cercabile
                e.Row("xx_codcli") = DesCliFor
            End If
            BeforeColUpdate_TESTA_et_codcli = True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' A zero causale clears the linked warehouse and the description and is accepted at once. A
    ''' non-zero causale must exist in CAUM, whose row in DttAppoggio supplies tb_causec.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_causale(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Dim DttAppoggio As New DataTable
        Dim i As Integer
        Try
            'verificare l'esistenza della causale di magazzino nella tabella CAUSMAG, se esiste la valorizzo altrimenti emetto un messaggio di errore
            If NTSCInt(e.ProposedValue) = 0 Then
                'L'utente ha cancellato il codice causale di magazzino, cancello anche la causale associata
                e.Row("et_magaz2") = 0 : e.Row("xx_causale") = "" : BeforeColUpdate_TESTA_et_causale = True : Exit Function
            Else
                ' DttAppoggio.Rows(0) below is read only inside this branch, where the code was
                ' found.
                If ValCodice(e, "CAUM", "xx_causale", oApp.Tr(Me, 128661422337500000, "Codice CAUSALE DI MAGAZZINO |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", DttAppoggio) Then
                    ' A zero tb_causec means the causale has no linked causale, so et_magaz2 in
                    ' the header is reset.
                    If NTSCInt(DttAppoggio.Rows(0)("tb_causec")) = 0 Then
                        'la causale di magazzino non prevede la causale collegata: azzero il magazzino collegato
                        e.Row("et_magaz2") = 0
                    End If
                    ' After propagation, only body rows whose ec_causale equals the new code get
                    ' their linked fields realigned.
                    If NTSCInt(e.ProposedValue) > 0 And dttEc.Rows.Count > 0 Then
                        ApplicaValSuTutteRighe("ec_causale", NTSCStr(e.ProposedValue), oApp.Tr(Me, 129737091922190457, "la causale di magazzino"))

                        'aggiorno la causale collegata nelle righe con la stessa causale di magazzino
                        For i = 0 To dttEc.Rows.Count - 1
                            ' Example: the new causale is 5 and tb_causec is 7, so every row with
                            ' ec_causale 5 gets ec_causale2 = 7. If tb_causec were 0, those rows
                            ' would instead get both ec_causale2 and ec_magaz2 set to 0. Rows with
                            ' another causale stay untouched.
                            If NTSCInt(dttEc.Rows(i)("ec_causale")) = NTSCInt(e.ProposedValue) Then
                                If NTSCInt(DttAppoggio.Rows(0)("tb_causec")) = 0 Then
                                    dttEc.Rows(i)("ec_causale2") = 0 : dttEc.Rows(i)("ec_magaz2") = 0
                                Else
                                    dttEc.Rows(i)("ec_causale2") = NTSCInt(DttAppoggio.Rows(0)("tb_causec"))
                                End If
                            End If
                        Next
                    End If
                End If
            End If

            BeforeColUpdate_TESTA_et_causale = True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_totdoc(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Try
            ' The value stored is the string produced by the application's amount format, not the
            ' raw number typed.
            e.ProposedValue = Format(e.ProposedValue, oApp.FormatImporti)
            BeforeColUpdate_TESTA_et_totdoc = True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the customer handler for the currency code: zero clears the description, a code
    ''' found in TABVALU fills xx_pagato2valu from tb_nomvalu, and an unknown code is reverted.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_pagato2valu(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Dim DttAppoggio As New DataTable
        Try
            'l'utente ha tolto la valutà: non effettuo la verifica 
            If NTSCInt(e.ProposedValue) = 0 Then
                e.Row("xx_pagato2valu") = ""
                BeforeColUpdate_TESTA_et_pagato2valu = True : Exit Function
            End If
            If oCldGsre.ValCodiceDb(NTSCStr(e.ProposedValue), strDittaCorrente, "TABVALU", "N", "", DttAppoggio, "", "", "") Then
                'la valuta esiste nella tabella TABVALU: ne riporto la descrizione
                e.Row("xx_pagato2valu") = NTSCStr(DttAppoggio.Rows(0)("tb_nomvalu")).Trim
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129588442061093750, "Codice valuta '|" & e.ProposedValue.ToString & "|' inesistente")))
                ' Reverts to the value currently in the column being changed, but the handler
                ' still returns True.
                e.ProposedValue = e.Row(e.Column.ColumnName)
            End If
            BeforeColUpdate_TESTA_et_pagato2valu = True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_datpromo(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Try

            ' Accepts every value without checks.
            BeforeColUpdate_TESTA_et_datpromo = True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_orpromo(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Try

            ' Accepts every value without checks.
            BeforeColUpdate_TESTA_et_orpromo = True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_scorpo(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Try
            ' While either flag is set the scorporo flag is frozen: the proposed value is replaced
            ' by the current one and the user is told why.
            If Me.bBlocchiAcconto Or Me.bBlocchiEvasioneImp Then
                e.ProposedValue = e.Row("et_scorpo")
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129629088465114352, "Il flag di scorporo non si può cambiare una volta iniziato il saldo di un documento di acconto o l'evasione di un impegno cliente\preventivo.")))
            End If

            BeforeColUpdate_TESTA_et_scorpo = True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
	End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_datcons(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
		Try

            ' The column check lets the handler work on body tables that lack ec_datcons. The date
            ' is propagated as its string form.
            If dttEc.Columns.Contains("ec_datcons") Then
                If dttEc.Rows.Count > 0 Then
                    Me.ApplicaValSuTutteRighe("ec_datcons", NTSCStr(e.ProposedValue), oApp.Tr(Me, 129737092554997313, "la data di consegna"))
                End If
            End If

			BeforeColUpdate_TESTA_et_datcons = True
		Catch Err As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
    End Function

#Region " *** Pagato e Pagato 2 *** "

    Public Overridable Function BeforeColUpdate_TESTA_et_pagato(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        ' Applied in order. First, header type R or Q forces zero and exits. Second, a negative
        ' amount is reverted to the current et_pagato, but only when the REPRATRESI table in
        ' dsShared is empty. Third, the surviving value goes through
        ' SuperamentoPagamentoTesseraPrepagata with dttPaga1, which returns the value actually
        ' stored. Example: -20 with REPRATRESI empty reverts to the current amount, and that
        ' amount is then checked against the prepaid cards.
        Try
            '-- Per righe di tipo R e Q il pagato è sempre zero
            If NTSCStr(dttEt.Rows(0)("et_tipork")) = "R" Or NTSCStr(dttEt.Rows(0)("et_tipork")) = "Q" Then e.ProposedValue = 0 : BeforeColUpdate_TESTA_et_pagato = True : Exit Function
            '-- per reintegro resi non permetto l'inversione del segno, capita frequentemente che l'utente lascia la spunta su reso ed aggiunge un articolo successivamente.
            If dsShared.Tables("REPRATRESI").Rows.Count = 0 AndAlso NTSCDec(e.ProposedValue) < 0 Then e.ProposedValue = e.Row("et_pagato")
            '-- per superamento pagato con valore tessere prepagate corrente
            e.ProposedValue = Me.SuperamentoPagamentoTesseraPrepagata(NTSCDec(e.ProposedValue), Me.dttPaga1)

            BeforeColUpdate_TESTA_et_pagato = True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_pagato2(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        ' Same sequence as et_pagato, with these differences: the type is read from e.Row, any
        ' negative amount is reverted to the current et_pagato2 whatever REPRATRESI holds, and the
        ' prepaid-card check uses dttPaga2.
        Try
            '-- Per reintegro resi non permetto l'inversione del segno
            '-- Per righe di tipo R e Q il pagato è sempre zero
            If NTSCStr(e.Row("et_tipork")) = "R" Or NTSCStr(e.Row("et_tipork")) = "Q" Then e.ProposedValue = 0 : BeforeColUpdate_TESTA_et_pagato2 = True : Exit Function
            If NTSCDec(e.ProposedValue) < 0 Then e.ProposedValue = e.Row("et_pagato2")
            e.ProposedValue = Me.SuperamentoPagamentoTesseraPrepagata(NTSCDec(e.ProposedValue), Me.dttPaga2)

            BeforeColUpdate_TESTA_et_pagato2 = True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

#End Region

End Class
