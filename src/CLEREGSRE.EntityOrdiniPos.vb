Partial Public Class CLEREGSRE
    Inherits CLERECORE

#Region "Istanze per Manutenzioni dell'ENTITY di tipo MASTER"

#Region "Istanza per Manutenzione ENTITY Gsor"
    'Classe utilizzata per le manutenzioni della "GSOR"
    Public Overridable Function InitExtGsor() As Boolean
        Try

            ' The first call creates and configures the sales-document engine; later calls reuse
            ' it and only reset it, so the event handler is attached only once.
            If oCleGsor Is Nothing Then
                'Controllo che le tabelle necessarie (Personalizzazione Pos) siano compilate
                If Not oCldGsre.ValCodiceDb("1", strDittaCorrente, "TABPEVE", "N") Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222101093750, "Tabella 'Personalizzazione Vendite' non compilata. Impostarla prima di proseguire")))
                    Return False
                End If
                If Not oCldGsre.ValCodiceDb("1", strDittaCorrente, "TABPEAC", "N") Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129413126665653584, "Tabella 'Personalizzazione Acquisti' non compilata. Impostarla prima di proseguire")))
                    Return False
                End If

                Dim strError As String = ""
                Dim objT As Object = Nothing

                If Not CLN__STD.NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BEORGNOR", "BEORGSOR", _
                                 objT, strError, False) Then
                    Throw New NTSException(oApp.Tr(Me, 128607611686875000, "ERRORE in fase di creazione Entity:" & vbCrLf & "|" & strError & "|"))
                End If
                oCleGsor = objT

                ' The handler is attached before Init, so events raised during Init are already
                ' passed on.
                AddHandler oCleGsor.RemoteEvent, AddressOf GestisciEventiEntityGsor
                ' If Init or InitExt fails, oCleGsor is cleared, so the next call creates the
                ' engine again.
                If Not oCleGsor.Init(oApp, oScript, oCleComm, , False) Then
                    RemoveHandler oCleGsor.RemoteEvent, AddressOf GestisciEventiEntityGsor
                    oCleGsor = Nothing
                    Return False
                End If
                'dopo l'init al client servono dei dati
                'per effettuare l'inizializzazione extra (dopo init)
                If Not oCleGsor.InitExt() Then
                    RemoveHandler oCleGsor.RemoteEvent, AddressOf GestisciEventiEntityGsor
                    oCleGsor = Nothing
                    Return False
                End If
                'disattivo eventuali caricamenti di lotti al click su ET default
                oCleGsor.bModuloCRM = False
                oCleGsor.bIsCRMUser = False
                oCleGsor.bNoCalcolaTotali = True
                'forzo il documento a retail
                oCleGsor.bDocDaRetail = True

                'Inserisco le disabilitazioni dei check
                oCleGsor.bDisabilitaCheckLotti = Me.bDisabilitaCheckLotti
                oCleGsor.bDisabilitaCheckUbicaz = Me.bDisabilitaCheckUbicaz
                oCleGsor.bDisabilitaCheckCommesse = Me.bDisabilitaCheckCommesse
                oCleGsor.bDisabilitaCheckFasi = Me.bDisabilitaCheckFasi
                oCleGsor.bDisabilitaCheckMatricole = Me.bDisabilitaCheckMatricole

                'selezioni che non richiedono il controllo dei fidi
                'come il documento acconto o la ddt di trasferimento
                oCleGsor.strContrFidoInsolinInsOrd = "N"

            Else
                ' Order matters: restore the document, cancel deposits listed in
                ' oCleGsor.dttAccconf, then reset the selection and page variables.
                oCleGsor.RipristinaDocumento()
                'devo annullare gli eventuali acconti (devono essere annullati solo spostando i collegati)
                Me.AnnullaAccconf(oCleGsor.dttAccconf)
                'resetta le variabili che servono per la selezione
                'quali documenti scaricare o caricare e la gestione delle pagine del docpos
                oCleGsor.ResetVar()
                ' ResetVar runs before these, so the retail flags and check settings are set again
                ' on every call. Changes to the bDisabilitaCheck fields therefore take effect on
                ' the next call. The CRM flags and the credit-check setting are set only at
                ' creation.
                oCleGsor.bDocDaRetail = True
                oCleGsor.bNoCalcolaTotali = True
                'Inserisco le disabilitazioni dei check
                oCleGsor.bDisabilitaCheckLotti = Me.bDisabilitaCheckLotti
                oCleGsor.bDisabilitaCheckUbicaz = Me.bDisabilitaCheckUbicaz
                oCleGsor.bDisabilitaCheckCommesse = Me.bDisabilitaCheckCommesse
                oCleGsor.bDisabilitaCheckFasi = Me.bDisabilitaCheckFasi
                oCleGsor.bDisabilitaCheckMatricole = Me.bDisabilitaCheckMatricole

            End If

            Return True

        Catch ex As Exception
            ' Depending on GestErrorCallThrow, the error is either thrown again or reported as an
            ' event with a False result.
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            Return False
        End Try

    End Function


    'evento che gestisce il cambio del tipo documento sulla gsor
    Public Overridable Sub GestisciEventiEntityGsor(ByVal sender As Object, ByRef e As NTSEventArgs)
        Try
            Dim strTipoEvento As String = e.TipoEvento
            ' The transport tables are stored before the event is passed on, so the handlers
            ' further up can already read them. Every event is passed on.
            If strTipoEvento = "SCHEDATRAS:" Then
                dttSchedaTraspTmp = oCleGsor.dttSCHETRASP
                dttEtSchedaTrasp = oCleGsor.dttET
            End If
            ThrowRemoteEvent(e)
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub
#End Region


#Region "Istanza per Manutenzione ENTITY Gpos"
    'Classe utilizzata per le manutenzioni della "GPOS"
    Public Overridable Function InitExtGpos() As Boolean
        Try
            ' The terminal engine is created once and never reset here.
            If oCleGpos Is Nothing Then
                Dim strError As String = ""
                Dim objT As Object = Nothing

                If Not CLN__STD.NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, _
                                 "BE__GPOS", "BE__GPOS", _
                                 objT, strError, False) Then
                    Throw New NTSException(oApp.Tr(Me, 130906794110188757, "ERRORE in fase di creazione Entity:" & vbCrLf & "|" & strError & "|"))
                End If
                oCleGpos = objT

                AddHandler oCleGpos.RemoteEvent, AddressOf GestisciEventiEntityGpos
                If Not oCleGpos.Init(oApp, oScript, oCleComm, , False) Then
                    RemoveHandler oCleGpos.RemoteEvent, AddressOf GestisciEventiEntityGpos
                    oCleGpos = Nothing
                    Return False
                End If
            End If

            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            Return False
        End Try

    End Function

    'evento che gestisce le risposte del pos
    Public Overridable Sub GestisciEventiEntityGpos(ByVal sender As Object, ByRef e As NTSEventArgs)
        Try
            Dim strTipoEvento As String = e.TipoEvento
            ' Terminal replies are handled here and not passed on. bRispostaPOSRicevuta is never
            ' cleared here, and neither message field clears the other. The caller must reset all
            ' three before waiting for a new reply.
            If strTipoEvento = "POS_ERROR" Then
                strRispostaPOSErrore = e.Message
                bRispostaPOSRicevuta = True
            ElseIf strTipoEvento = "POS_OK" Then
                strRispostaPOSOk = e.Message
                bRispostaPOSRicevuta = True
            Else
                ThrowRemoteEvent(e)
            End If
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub

#End Region

#End Region

End Class
