' Sends a card payment for a newly created document to a POS terminal and records the outcome on
' the document. The request method checks whether either of the document's two payment lines maps
' to a POS payment type, initialises the terminal and sends the amount. It then waits until
' bRispostaPOSRicevuta is set outside this code, and reads strRispostaPOSErrore to decide between
' success and a retry prompt. On success the reply in strRispostaPOSOk is parsed for a payment
' code, and the index helper chooses which payment slot to update. Each method either throws or
' raises a remote event on error, depending on GestErrorCallThrow.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports SytaVan.CLN__STD
Imports System.Drawing.Printing
Imports SytaVan.CLDDOCSRE
Imports SytaVan.CLE__PARA


Partial Public Class CLEREGSRE
    Inherits CLERECORE

    Public Overridable Function RichiestaPagamentoPOS() As Boolean
        Try
            'verifiche preliminari
            If Not bNew Then Return True
            If CLN__STD.NTSCInt(dttPC.Rows(0).Item("tb_codcpos")) = 0 Then Return True
            Dim lTipoPagamentoPOS As CLE__GPOS.TipoPagamentoPOS
            Dim dImporto As Decimal
            Dim drEt As DataRow = dttEt.Rows(0)
            ' AndAlso means the second payment line is checked only when the first is not
            ' eligible, so the first eligible line sets the type and amount; with neither eligible
            ' no POS request is made and True is returned.
            If Not VerificaTipoIncassoPOS(CLN__STD.NTSCInt(drEt.Item("et_codpaga")), CLN__STD.NTSCDec(drEt.Item("et_pagato")), lTipoPagamentoPOS, dImporto) AndAlso _
                Not VerificaTipoIncassoPOS(CLN__STD.NTSCInt(drEt.Item("et_codpaga2")), CLN__STD.NTSCDec(drEt.Item("et_pagato2")), lTipoPagamentoPOS, dImporto) Then Return True
            drEt = Nothing

            If Not InitExtGpos() Then Return False

            If Not oCleGpos.InizializzaPOS(Me.strDittaCorrente, CLN__STD.NTSCInt(dttPC.Rows(0).Item("tb_codcpos"))) Then Return False

            ' The outer loop resends the request only after a Yes answer; No leaves with True
            ' without applying a confirmation, and Cancel deletes the document and returns False.
            While True
                ' Both reply fields are reset before each send so a reply left from a previous
                ' attempt is not read as the answer to this one.
                Me.bRispostaPOSRicevuta = False
                Me.strRispostaPOSErrore = ""
                If Not oCleGpos.InviaPagamento(dImporto, lTipoPagamentoPOS) Then Return False

                ' This polls every 100 ms with no timeout, so the call blocks until the reply flag
                ' becomes true.
                While Not Me.bRispostaPOSRicevuta
                    System.Threading.Thread.Sleep(100)
                End While

                ' An empty or blank error text is taken as a positive reply.
                If Me.strRispostaPOSErrore.Trim = "" Then
                    RichiestaPagamentoPos_ValutaConfermaPositiva()
                    Exit While
                Else
                    Dim evMsg As New NTSEventArgs("MSG_YESNOCANC", oApp.Tr(Me, 130906872699019788, "Durante la comunicazione con il POS si è verificato l'errore:|" & vbCrLf & Me.strRispostaPOSErrore & vbCrLf & "|Inviare nuovamente la richiesta al POS?"))
                    ThrowRemoteEvent(evMsg)
                    Select Case evMsg.RetValue
                        Case "NO"
                            Exit While
                        Case "CANCEL"
                            CancellaDocumento()
                            Return False
                    End Select
                End If
            End While
            Return True

        Catch ex As System.Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, ""))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "")))
            End If
        End Try
    End Function

    Public Overridable Function VerificaTipoIncassoPOS(lCodPaga As Integer, dPagato As Decimal, ByRef lTipoPagamentoPOS As CLE__GPOS.TipoPagamentoPOS, ByRef dImporto As Decimal) As Boolean
        Dim dttPagamSrc As New DataTable
        Try
            ' A zero payment code or an amount of zero or less means the line is not a POS
            ' payment.
            If lCodPaga = 0 OrElse dPagato <= 0 Then Return False
            If Not oCldGsre.ValCodiceDb(lCodPaga.ToString, Me.strDittaCorrente, "TABPAGA", "N", , dttPagamSrc) Then Return False
            Dim strTipo As String = CLN__STD.NTSCStr(dttPagamSrc.Rows(0).Item("tb_tipincecr"))
            ' Only tb_tipincecr values "B" and "V" are POS types; any other value returns False
            ' and leaves both ByRef outputs untouched.
            If strTipo = "B" Then
                lTipoPagamentoPOS = CLE__GPOS.TipoPagamentoPOS.PagamentoACredito
            ElseIf strTipo = "V" Then
                lTipoPagamentoPOS = CLE__GPOS.TipoPagamentoPOS.ACredito_Revolving
            Else
                Return False
            End If
            dImporto = dPagato
            Return True
        Catch ex As System.Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, ""))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "")))
            End If
        End Try
    End Function

    Public Overridable Sub RichiestaPagamentoPos_ValutaConfermaPositiva()
        Try
            ' For a reply such as "codpaga=12;x=5", the entries are "codpaga=12" and "x=5"; only
            ' codpaga is acted on, and entries without exactly one "=" are skipped.
            For Each riga As String In Me.strRispostaPOSOk.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                Dim Dati() As String = riga.Split("="c)
                If Dati.Length <> 2 Then Continue For 'Riga formattata male, ignorata
                Select Case Dati(0).ToLower
                    Case "codpaga"
                        Dim lcodpag As Integer = NTSCInt(Dati(1))
                        ' A code that converts to 0 leaves the document payment unchanged.
                        If lcodpag = 0 Then Continue For
                        Dim drEt As DataRow = Me.dttEt.Rows(0)
                        Me.oCldGsre.AggiornaPagamentoDaPOS(New NTSDoc(Me.strDittaCorrente, NTSCStr(drEt.Item("et_tipork")), NTSCInt(drEt.Item("et_anno")), NTSCStr(drEt.Item("et_serie")), NTSCInt(drEt.Item("et_numcom"))), RichiestaPagamentoPos_DeterminaIndicePagamento, lcodpag)
                        drEt = Nothing
                End Select
            Next
        Catch ex As System.Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, ""))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "")))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" when the first payment line is POS-eligible and "2" otherwise, including after a
    ''' handled error, so the update targets the line that triggered the POS request.
    ''' </summary>
    Public Overridable Function RichiestaPagamentoPos_DeterminaIndicePagamento() As String
        Try
            Dim drEt As DataRow = Me.dttEt.Rows(0)
            ' Nothing is passed for the ByRef outputs because only the Boolean result is needed
            ' here.
            If Me.VerificaTipoIncassoPOS(NTSCInt(drEt.Item("et_codpaga")), NTSCDec(drEt.Item("et_pagato")), Nothing, Nothing) Then Return ""
            drEt = Nothing
        Catch ex As System.Exception
            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, ""))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "")))
            End If
        End Try
        Return "2"
    End Function
End Class
