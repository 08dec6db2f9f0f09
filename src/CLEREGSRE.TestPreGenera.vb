' Checks a document before generation and returns False at the first failed check, after raising a
' remote event with a translated message. The checks run in order: the no-modify permission, then
' the credit and unpaid-invoice block, then the order date, then whether each referenced order
' still exists, and finally the IntraSTAT nomenclature codes. The code reads the header from row 0
' of dttET and the lines from dttEC. bEraBloccato carries a found block over to later calls.
Imports System.Data.SqlTypes
Imports System.Math
Imports SytaVan.CLN__STD
Imports SytaVan.CLU__STR
Partial Public Class CLEREGSRE
    Inherits CLERECORE


    Public Overridable Function TestPreGenera() As Boolean

        Dim bBloccato As Boolean
        Dim dtrCom() As DataRow
        Dim e As NTSEventArgs
        Dim i As Integer
        Dim j As Integer
        Dim rowcom() As DataRow


        Try

            'controllo del supertutende
            If bNoModifica Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129633419824598411, _
                                "L'utente non dispone dei permessi per modificare il documento.")))
                Return False
            End If

            'TESTO FIDO E INSOLUTI
            If strContrFidoInsolin = "S" And (bNew Or strTipo = "C") Then
                'ALLORA CONTROLLO FIDO
                'controllo del blocco del cliente
                If lClienteGenerico <> NTSCInt(dttET.Rows(0).Item("et_conto")) Then

                    If bEraBloccato Then
                        ' The first argument passes the block state remembered from an earlier
                        ' call. bBloccato is then tested to decide whether to stop.
                        CheckFidoInsol(True, NTSCInt(dttET.Rows(0).Item("et_conto")), dttET, bBloccato)

                    Else
                        CheckFidoInsol(False, NTSCInt(dttET.Rows(0).Item("et_conto")), dttET, bBloccato)
                    End If

                    If bBloccato Then

                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128521109933568000, _
                                                                         "Blocco cliente : conferma del documento impossibile se non verrà sbloccato in anagrafica!")))
                        ' Remembered so that the next call reaches the branch above and passes
                        ' True to CheckFidoInsol.
                        bEraBloccato = True
                        Return False
                    End If
                End If

            End If


            If bNew OrElse strTipo = "C" Then
                'controllo della data di commessa
                If NTSCDate(dttET.Rows(0).Item("et_datcom")).ToShortDateString <> Now.ToShortDateString() Then
                    ' The "|" characters in the text mark where the date is placed in the
                    ' translated message. The answer comes back in e.RetValue once the event
                    ' returns.
                    e = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, _
                            129785240077271335, "La data delle comanda (|" & _
                            CStr(NTSCDate(dttET.Rows(0).Item("et_datcom")).ToShortDateString()) & _
                            "|) non è quella odierna." + ControlChars.NewLine + _
                        "Utilizzare la data odierna sul documento generato?"))
                    Me.ThrowRemoteEvent(e)
                    If e.RetValue = "YES" Then

                        For i = 0 To dttEC.Rows.Count - 1
                            ' Only line dates equal to the old header date are moved to today. For
                            ' example, if ec_datini equals et_datcom it becomes today, while a
                            ' later ec_datfin stays unchanged.
                            If NTSCDate(dttET.Rows(0).Item("et_datcom")) = NTSCDate(dttEC.Rows(i).Item("ec_datini")) Then
                                dttEC.Rows(i).Item("ec_datini") = Now().ToShortDateString
                            End If

                            If NTSCDate(dttET.Rows(0).Item("et_datcom")) = NTSCDate(dttEC.Rows(i).Item("ec_datfin")) Then
                                dttEC.Rows(i).Item("ec_datfin") = Now().ToShortDateString
                            End If
                        Next

                        ' The header is changed after the loop because the loop compares each line
                        ' against the old header date. Updating it first would leave no line
                        ' matching.
                        dttET.Rows(0).Item("et_datcom") = Now().ToShortDateString
                    End If

                End If


                'controllo che ogni comanda che si sta evadendo sia esistente

                dtrCom = dttEC.Select("xxo_comanda > 0")
                ' Only adjacent duplicates are skipped. The sequence 5,5,7 checks order 5 once,
                ' while 5,7,5 checks it twice.
                For j = 0 To dtrCom.Length - 1
                    If j > 0 AndAlso NTSCInt(dtrCom(j).Item("xxo_comanda")) = NTSCInt(dtrCom(j - 1).Item("xxo_comanda")) Then
                        Continue For
                    End If

                    If Not oCldGsre.VerificaComandaEsiste(strDittaCorrente, NTSCInt(dtrCom(j).Item("xxo_comanda"))) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                 130794435890970621, _
                                     "La comanda |" & CStr(NTSCInt(dtrCom(j).Item("xxo_comanda"))) & _
                                     "| che si sta evadendo non esiste più.")))
                        Return False

                    End If

                Next

            End If


            If NTSCInt(dttET.Rows(0).Item("et_codntra")) > 0 Then

                ' Lines whose ec_codart is 'D' are left out. Only the first offending line is
                ' named in the message.
                rowcom = dttEC.Select("ec_codart <> 'D' AND ec_codnomc IS Null")
                If rowcom.Length > 0 Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                        128734887215303839, _
                         "L'articolo |" & UCase(NTSCStr(rowcom(0).Item("ec_codart"))) & _
                         "| nella riga |" & rowcom(0).Item("ec_riga").ToString & _
                         "|  non possiede il Codice nomenclatura combinata, obbligatorio per i movimenti IntraSTAT.")))
                    Return False
                End If

            End If

            Return True


        Catch ex As Exception

            ' When the error is raised as an event instead of thrown, execution reaches the end
            ' without a Return, so the function yields False by default.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Call Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function


End Class
