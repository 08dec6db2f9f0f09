' Column-change handlers for the document header row (dttEt row 0). The BeforeColUpdate_TESTA_*
' functions check a proposed value and, to reject it, put the row's current value back into
' ProposedValue and return False. AfterColUpdate_TESTA is the common after-change entry point: it
' marks the document as changed, raises a grid refresh event and uses reflection to call the
' matching AfterColUpdate_TESTA_<column> method. Those methods read the client, payment and card
' tables (dttClie, dttPaga1, dttPaga2, dttTessera) and write dependent header fields. Flags such
' as bNonValidare, bInValidazArtico and bNoMsgTpbf are raised around writes that would otherwise
' cascade into further handlers.
Option Strict Off
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Reflection
Imports System.Linq

Partial Public Class CLEREGSRE
  Inherits CLERECORE

#Region "Programmi Base"

#Region " Before Change "
    ''' <summary>
    ''' The limit applies only when the document total is positive. With et_totdoc 100, a proposed
    ''' discount of 120 raises the message, restores the old value and returns False. When the total
    ''' is 0 or negative, any discount is accepted.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_abbuono(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Try

            If NTSCDec(dttEt.Rows(0).Item("et_totdoc")) > 0 Then
                If NTSCDec(e.ProposedValue) > NTSCDec(dttEt.Rows(0).Item("et_totdoc")) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129772405371904898, "L'abbuono non può essere superiore al totale del documento")))
                    ' ProposedValue is what the DataTable stores once the event ends, so resetting
                    ' it to the row's current value cancels the edit.
                    e.ProposedValue = e.Row.Item("et_abbuono")
                    Return False
                End If
            End If

            Return True

        Catch ex As Exception
            ' Each handler reports errors this way: GestErrorCallThrow decides whether the
            ' formatted error is rethrown as NTSException or sent to the caller as a remote event
            ' with an empty event name.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me)) Else ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function
    Public Overridable Function BeforeColUpdate_TESTA_et_codntra(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Try
            ' a questo punto devo avere un valore e quel valore deve essere valido
            ValCodice(e, "NTRA", "xx_codntra", oApp.Tr(Me, 128661399066562500, "Codice NATURA TRANSAZIONE |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N")
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me)) Else ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function
    Public Overridable Function BeforeColUpdate_TESTA_et_codport(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Try
            ' a questo punto devo avere un valore e quel valore deve essere valido
            ValCodice(e, "MPOR", "xx_codport", oApp.Tr(Me, 128661399652812500, "Codice TRASPORTO INTRASTAT '|" & e.ProposedValue.ToString & "|' non corretto"), "S")
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me)) Else ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function
    Public Overridable Function BeforeColUpdate_TESTA_et_codrsta(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Try
            ' a questo punto devo avere un valore e quel valore deve essere valido
            ValCodice(e, "RSTA", "xx_codrsta", oApp.Tr(Me, 128661400446718750, "Codice REGIME STATISTICO |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N")
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me)) Else ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function
  ''' <summary>
  ''' A code that converts to 0 clears the cached card data and is accepted. Any other code must
  ''' pass ValoreTesseraPrepagata, which fills a temporary table. dttTessera is replaced only on
  ''' success, so a rejected card leaves the previously cached card data in place.
  ''' </summary>
  Public Overridable Function BeforeColUpdate_TESTA_et_codtes(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
    Dim dttTmp As DataTable = Nothing
    Try
      If NTSCInt(e.ProposedValue) = 0 Then
        dttTessera = Nothing
        Return True
      End If

      If ValoreTesseraPrepagata(NTSCStr(e.ProposedValue), dttTmp) = False Then
        e.ProposedValue = e.Row.Item("et_codtes")
        Return False
      End If

      dttTessera = dttTmp
      Return True

    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me)) Else ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
    End Try
  End Function

#End Region

#Region " AfterColUpdate "

    Public Overridable Sub AfterColUpdate_TESTA(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim strMethod As String
        Dim met As MethodInfo

        Try
            ' strPrevCelValue holds upper-case column names, each followed by ";". A listed
            ' column, except ET_CONTO, skips exactly one after-update round and loses one entry.
            ' Example: "ET_LISTINO;ET_CODPAGA;" with column et_codpaga finds index 11 and removes
            ' 11 characters, leaving "ET_LISTINO;".
            If strPrevCelValue.Contains(e.Column.ColumnName.ToUpper & ";") _
                AndAlso e.Column.ColumnName.ToUpper <> "ET_CONTO" Then
                strPrevCelValue = strPrevCelValue.Remove(strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";"), e.Column.ColumnName.ToUpper.Length + 1)
                Return
            End If

            ' Changes made while the document is being opened do not mark it as modified.
            If Not bInApertura Then bHasChanges = True
            ' The refresh event carries the table and column names joined by "§".
            ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName & "§" & e.Column.ColumnName))
            e.Row.EndEdit()
            e.Row.EndEdit()

            ' Type.GetMethod with only a name is case-sensitive and finds public methods only.
            ' Handlers must therefore be public and end with the lower-case column name. Because
            ' Me.GetType is used, overrides in derived classes are picked up. Their Boolean
            ' results are discarded.
            strMethod = "AfterColUpdate_TESTA_" & e.Column.ColumnName.ToLower
            met = Me.GetType.GetMethod(strMethod)
            If Not met Is Nothing Then met.Invoke(Me, New Object() {sender, e})

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me)) Else ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Sub
    Public Overridable Function AfterColUpdate_TESTA_et_tipork(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Dim dtt As New DataTable
        Try
            ' Document types R and Q cannot carry paid amounts, so both payment amounts are
            ' cleared.
            If NTSCStr(e.ProposedValue) = "R" OrElse NTSCStr(e.ProposedValue) = "Q" Then
                e.Row.Item("et_pagato") = 0
                e.Row.Item("et_pagato2") = 0
            End If
            ' SOLO SE NON SI SONO GENERATI ACCONTI IN AUTOMATICO IN FASE DI ACQUOSITO DDT DA ORDINE
            If Not bGenerazioneDocumentoAccontoAutomatica Then

                ' When no bf type can be set from the account and document type, a per-type
                ' default is read from the key "RetailDefTipobf" followed by the current
                ' et_tipork. For example, type R reads "RetailDefTipobfR". That value is written
                ' only when it is non-zero and differs from the current one, and bNoMsgTpbf is
                ' raised around the write.
                If Not SettaTipoBFFromContoETipoRk(NTSCStr(e.ProposedValue), NTSCInt(e.Row.Item("et_conto"))) Then
                    If LeggiPers("RetailDefTipobf" & NTSCStr(dttEt.Rows(0).Item("et_tipork")), dtt) Then
                        If NTSCInt(dtt.Rows(0).Item("val")) <> NTSCInt(dttEt.Rows(0).Item("et_tipobf")) And
                          NTSCInt(dtt.Rows(0).Item("val")) <> 0 Then
                            bNoMsgTpbf = True
                            dttEt.Rows(0).Item("et_tipobf") = NTSCInt(dtt.Rows(0).Item("val"))
                            bNoMsgTpbf = False
                        End If
                    End If
                End If
            End If

            ' dtt is reused for the series lookup. A failure from GetSerie is passed back as
            ' False, and the series is copied only when a row was returned.
            If Not GetSerie(dtt) Then Return False
            If dtt.Rows.Count > 0 Then dttEt.Rows(0).Item("et_serie") = dtt.Rows(0).Item("serie")
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me)) Else ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function
    Public Overridable Function AfterColUpdate_TESTA_et_conto(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Dim nListino As Integer
        Dim dtt As New DataTable
        Dim c As Integer
        Dim privato As String


        Try

            ' Without a loaded client row nothing is recalculated.
            If dttClie.Rows.Count = 0 Then Return True

            ' This listino is computed with the old destination. It is computed again at the end,
            ' after et_coddest has been replaced by the client's default destination.
            nListino = CalcolaListinoCliente(NTSCInt(e.ProposedValue), NTSCInt(e.Row.Item("et_coddest")))
            If nListino <> NTSCInt(e.Row.Item("et_listino")) Then
                e.Row.Item("et_listino") = nListino
            End If

            '' PER EVITARE CHE IL CAMBIO DEL CLIENTE CAMBIA L'INDIRIZZO/DESTINO DI SPEDIZIONE 
            '' DATO CHE NEL CASO DI DDT DA ORDINE SI RIPORTA L'INDIRIZZO DI SPEDNE DELL'ORDINE
            bNonValidare = True
            e.Row.Item("et_coddest") = NTSCInt(dttClie.Rows(0).Item("an_destin"))
            bNonValidare = False

            '' IN ALCUNI CASI SI E' OBBLIGATI A NON CERCARE IL PREZZO
            If Not bNoCercaPrezzoCambioCliente Then
                ' DEVO RIMUOVERE I LISTINI E PROVARE A COMPORRLI
                bInValidazArtico = True
                ' Price conditions are rebuilt for every detail row. Rows whose ec_codart is "D"
                ' or "M" are skipped. Each remaining row has its article reread into dtt, then
                ' gets conditions applied with the article's ar_clascon and nClscan before its
                ' values are recalculated. bInValidazArtico stays raised for the whole loop.
                For c = 0 To dttEc.Rows.Count - 1
                    ' SOLO SE UN ARTICOLO REALE E NON NOTA
                    If NTSCStr(dttEc.Rows(c).Item("ec_codart")) = "D" Or NTSCStr(dttEc.Rows(c).Item("ec_codart")) = "M" Then Continue For
                    ValidaCodiceArticolo(NTSCStr(dttEc.Rows(c).Item("ec_codart")), "", dtt)

                    If dtt.Rows.Count > 0 Then
                        SettaCondCommerciali(True, True, False, dttEc.Rows(c), NTSCInt(dtt.Rows(0).Item("ar_clascon")), nClscan, 0, False)
                        SettaValoriRiga(dttEc.Rows(c))
                    End If

                Next
                bInValidazArtico = False
            End If

            ' Total points are reset whenever the client changes.
            dttEt.Rows(0).Item("xx_totpunti") = 0

      ' Document-type and payment defaults are proposed only for new documents or when strTipo is
      ' "C". Private clients (an_privato "S") use the Retail keys, and all others use the
      ' corresponding "Azi" keys. If any read fails the method returns False, and assignments
      ' already made stay in place.
      If bNew Or strTipo = "C" Then

        privato = NTSCStr(dttClie.Rows(0).Item("an_privato"))
        If privato = "S" Then

          ' IN CASO DI PRIVATO LEGGO DA PERS
          If LeggiPers("RetailDefTipoRk", dtt) = False Then
            Return False
          Else
            dttEt.Rows(0).Item("et_tipork") = dtt.Rows(0).Item("val")
          End If
          ' When payments are proposed, the second payment code is always overwritten. The first
          ' is filled only while it is still 0, so a code already chosen is kept.
          If bNoPagamentiProposti = False Then
            If LeggiPers("RetailDefPaga2", dtt) = False Then
              Return False
            Else
              dttEt.Rows(0).Item("et_codpaga2") = dtt.Rows(0).Item("val")
            End If
            If NTSCInt(dttEt.Rows(0).Item("et_codpaga")) = 0 Then

              If LeggiPers("RetailDefPaga", dtt) = False Then
                Return False
              Else
                dttEt.Rows(0).Item("et_codpaga") = dtt.Rows(0).Item("val")
              End If
            End If
          End If
        Else
          ' IN CASO DI AZIENDA LEGGO LA TIPO PER AZIENDA IN PERS
          If LeggiPers("RetailDefTipoRkAzi", dtt) = False Then
            Return False
          Else
            dttEt.Rows(0).Item("et_tipork") = dtt.Rows(0).Item("val")
          End If
          If bNoPagamentiProposti = False Then


            If LeggiPers("RetailDefPaga2Azi", dtt) = False Then
              Return False
            Else
              dttEt.Rows(0).Item("et_codpaga2") = dtt.Rows(0).Item("val")
            End If
            If NTSCInt(dttEt.Rows(0).Item("et_codpaga")) = 0 Then
              'leggo il pagamento in PERS per le aziende 

              If LeggiPers("RetailDefPagaAziende", dtt) = False Then
                Return False
              Else
                dttEt.Rows(0).Item("et_codpaga") = dtt.Rows(0).Item("val")
              End If

            End If
          End If

        End If
      End If



      ' The listino is recomputed from the new account and the destination set above.
      e.Row.Item("et_listino") = CalcolaListinoCliente(NTSCInt(e.ProposedValue), NTSCInt(e.Row.Item("et_coddest")))

            ' Forzo Agente Controparte
            lAgControp = NTSCInt(dttClie.Rows(0).Item("an_agcontrop"))

            ' The transaction nature is copied from the client on every client change, replacing
            ' what the header held.
            e.Row.Item("et_codntra") = dttClie.Rows(0).Item("an_codntra")

            ThrowRemoteEvent(New NTSEventArgs("DESCRCLIE", ""))

            ' CARICO EVENTUALI PROMOZIONI
            CaricaPromozioni()
            ' Promotions are loaded before they are calculated, so the calculation works on the
            ' new client's set.
            CalcolaPromozioni()

            ' If a return-practice row is present in the shared dataset, the first one receives
            ' the new client's data.
            If dsShared.Tables("REPRATRESI").Rows.Count > 0 Then
                CompilaDatiClientePraticaReso(dsShared.Tables("REPRATRESI").Rows(0))
            End If

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me)) Else ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function
  Public Overridable Function AfterColUpdate_TESTA_et_codpaga(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
    Try
      ' Payment-derived fields are set only for a non-zero code with a loaded payment row. The
      ' payment discount is copied unless bNoPropoScontoPag is set. Collection expenses apply only
      ' when et_flspinc is "S"; otherwise they are zeroed.
      If NTSCInt(e.ProposedValue) <> 0 AndAlso dttPaga1 IsNot Nothing AndAlso dttPaga1.Rows.Count > 0 Then

        ' Non recuperare lo sconto pagamento se non richiesto, viene ridato nel momento
        ' in cui si svuota il documento
        ' Recupero lo sconto pagamento
        If Not bNoPropoScontoPag Then e.Row.Item("et_scopag") = NTSCDec(dttPaga1.Rows(0).Item("tb_scopaga"))
        If e.Row.Item("et_flspinc").ToString = "S" Then
          ' Spese incasso gestite dal foxlink avanzato ho bisogno del codice pagamento
          e.Row.Item("et_speinc") = NTSCDec(dttPaga1.Rows(0).Item("tb_speinca"))
        Else
          e.Row.Item("et_speinc") = 0
        End If

        ' Divido il totale tra contante e non contante. 
        ' Il non contante viene dopo

        If NTSCInt(dttPaga1.Rows(0).Item("tb_tippaga")) <> 4 Then
          bPaga1Riba = True
          If NTSCDec(e.Row.Item("et_totdoc")) > NTSCDec(e.Row.Item("et_pagato2")) And bPaga1Riba Then
            e.Row.Item("et_pagato") = NTSCDec(e.Row.Item("xx_dapagare")) - NTSCDec(e.Row.Item("et_pagato2"))
          Else
            e.Row.Item("et_pagato") = 0
          End If
        End If
        ' The amount is then passed through the prepaid-card check, which may change it.
        e.Row.Item("et_pagato") = SuperamentoPagamentoTesseraPrepagata(NTSCDec(e.Row.Item("et_pagato")), dttPaga1)
      End If

      ' Azzero la data di pagamento
      If NTSCInt(e.ProposedValue) = 0 Then
        If NTSCStr(e.Row.Item("et_datcom")).Trim <> "" Then
          e.Row.Item("et_datapag") = NTSCDate(e.Row.Item("et_datcom")).ToShortDateString
        End If
      Else
        If dttPaga1.Rows.Count > 0 Then
          If NTSCInt(dttPaga1.Rows(0).Item("tb_decpaga")) <> 4 Then ' Controllo se è "data scadenza"
            If NTSCStr(e.Row.Item("et_datcom")).Trim <> "" Then
              e.Row.Item("et_datapag") = NTSCDate(e.Row.Item("et_datcom")).ToShortDateString
            End If
          End If
        End If
      End If

            ' The flag is reset and the form is told the payment codes changed before the amount
            ' checks run.
            bModifCastScad = False
            ThrowRemoteEvent(New NTSEventArgs("AGGCODPAG", ""))

            'controllo soglia massima contanti
            SogliaMassimaContanti(NTSCDec(dttEt.Rows(0).Item("et_pagato")), dttPaga1)
            ' controllo in automatico se il pagamento è tessera prepagata
            e.Row.Item("et_pagato") = SuperamentoPagamentoTesseraPrepagata(NTSCDec(e.Row.Item("et_pagato")), dttPaga1)

            ' Totals are recalculated last, so they reflect the final paid amounts and dates.
            CalcolaTotali()
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me)) Else ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function
    ''' <summary>
    ''' Second-payment counterpart of the handler above, using dttPaga2, et_datapag2 and et_pagato2.
    ''' It does not set a discount, expenses or split the amount, and leaves the amount as entered
    ''' apart from the threshold and card checks.
    ''' </summary>
    Public Overridable Function AfterColUpdate_TESTA_et_codpaga2(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean

        Try

            ' Azzero la data di pagamento
            If NTSCInt(e.ProposedValue) = 0 Then
                If NTSCStr(e.Row.Item("et_datcom")).Trim <> "" Then
                    e.Row.Item("et_datapag2") = NTSCDate(e.Row.Item("et_datcom")).ToShortDateString
                End If
            Else
                If dttPaga2.Rows.Count > 0 Then
                    If NTSCInt(dttPaga2.Rows(0).Item("tb_decpaga")) <> 4 Then ' Controllo se è "data scadenza"
                        If NTSCStr(e.Row.Item("et_datcom")).Trim <> "" Then
                            e.Row.Item("et_datapag2") = NTSCDate(e.Row.Item("et_datcom")).ToShortDateString
                        End If
                    End If
                End If
            End If


            ThrowRemoteEvent(New NTSEventArgs("AGGCODPAG", ""))

            'controllo soglia massima contanti
            SogliaMassimaContanti(NTSCDec(dttEt.Rows(0).Item("et_pagato2")), dttPaga2)
            ' controllo in automatico se il pagamento è tessera prepagata
            e.Row.Item("et_pagato2") = SuperamentoPagamentoTesseraPrepagata(NTSCDec(e.Row.Item("et_pagato2")), dttPaga2)

            CalcolaTotali()


            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me)) Else ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

#End Region

#End Region

End Class
