' Fills the pricing, discount and commission data of one detail row (dtrEc) through an
' NTSCondCommerciali object. SettaCondCommerciali_PreparaInformazioni builds the search input from
' the row, the header table dttEt, the article table dttArt and the department table dttReparto.
' SettaPrezzo, SettaSconti and SettaProvv then copy the object's outputs back into the row, and
' SettaPrezzo ends by calling SettaPrezzoListino, which may run a second search on another price
' list. The methods share class state such as dttEt, dttList, bModGPE, nPrperqta and nScperqta,
' and read only row 0 of dttEt, so the header table needs at least one row. Every method catches
' its exceptions and then, depending on GestErrorCallThrow, either rethrows them as NTSException
' or raises them as a remote event.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices.Marshal
Imports SytaVan.CLN__STD

Partial Public Class CLEREGSRE
	Inherits CLERECORE
	
	'STIPARE REMOTE: variabili da stipare nel remote

    'Ver. 4.0.4.2.13 Inizio
    'Ver. 4.0.4.2.13 Fine


#Region " Sezione prezzi e sconti "
    ''' <summary>
    ''' Only fills the input and the bCalcola flags; no search runs here. The object is created
    ''' before the Try block, so it is returned even when an error is caught and not rethrown,
    ''' possibly only partly filled.
    ''' </summary>
    Public Overridable Function SettaCondCommerciali_PreparaInformazioni(ByVal bSettaPrezzo As Boolean, ByVal bSettaSconti As Boolean, ByVal bSettaProvv As Boolean, ByVal dtrEc As DataRow, ByVal dttArt As DataTable, ByVal nClascon As Integer, ByVal nClscan As Integer) As NTSCondCommerciali
        '******************************************************************
        ' Questo codice va eseguito in locale ( a causa delle tabelle sempre
        ' aggiornate o in scrittura nei detail area, es.: bCalcPrev, LotRiord )
        '******************************************************************
        Dim nCodpromo As Integer
        Dim nListino As Integer
        Dim oCondCommerciali As NTSCondCommerciali = IstanziaNTSCondCommerciali()

        Try

            If Me.bModGPE = True Then
                'Forzature per estrarre il prezzo piu' basso nei vari tipi promozione
                nCodpromo = -1
            Else
                ' Outside GPE mode the promotion type comes from the row's ec_codtpro.
                nCodpromo = NTSCInt(dtrEc("ec_codtpro"))
            End If

            ' A non-zero xxo_listpromo on the row replaces the header list. For example,
            ' xxo_listpromo 0 with et_listino 3 gives list 3, while xxo_listpromo 7 gives list 7.
            If NTSCInt(dtrEc("xxo_listpromo")) = 0 Then
                nListino = NTSCInt(dttEt.Rows(0).Item("et_listino"))
            Else
                nListino = NTSCInt(dtrEc("xxo_listpromo"))
            End If

            'Ver. 4.0.6.1.4 Inizio
            If NTSCStr(dttReparto.Rows(0).Item("tb_flpresco")) = "R" Then
                ' When the department's tb_flpresco is "R", the nClscan argument is discarded and
                ' the department's tb_clascon is used instead.
                nClscan = NTSCInt(dttReparto.Rows(0).Item("tb_clascon"))
            End If
            'Ver. 4.0.6.1.4 Fine


            GetListino(nListino)


            ' These flags tell the search which of price, discounts and commissions to compute,
            ' and they mirror which Setta methods the caller is expected to apply.
            oCondCommerciali.bCalcolaPrezzo = bSettaPrezzo
            oCondCommerciali.bCalcolaSconti = bSettaSconti
            oCondCommerciali.bCalcolaProvvigioni = bSettaProvv


            With oCondCommerciali

                'input
                .Input.strDitta = strDittaCorrente
                .Input.strCodart = NTSCStr(dtrEc("ec_codart"))
                ' Customer, destination, agents, header discounts and document date all come from
                ' row 0 of the header table.
                .Input.lConto = NTSCInt(dttEt.Rows(0).Item("et_conto"))
                .Input.lDestdiv = NTSCInt(dttEt.Rows(0).Item("et_coddest"))

                .Input.nListino = nListino
                'PER 4.0.4.3.A
                .Input.bGestionePrezzi = bGestionePrezzi

                .Input.strUnmis = NTSCStr(dtrEc("ec_unmis"))
                .Input.strUmp = NTSCStr(dtrEc("ec_ump"))
                .Input.nFase = NTSCInt(dtrEc("ec_fase"))
                '??? PARAMETRICO DAL CLIENTE 
                .Input.strTipoval = "P"

                ' Promotions are always considered. In GPE mode they are combined with code -1 and
                ' the retail flag, and otherwise bRetail is left unset.
                .Input.bConspromo = True

                .Input.nCodpromo = nCodpromo

                If Me.bModGPE = True Then
                    .Input.bRetail = True
                End If

                .Input.dtDatdoc = NTSCDate(dttEt.Rows(0).Item("et_datcom"))
                .Input.dColli = NTSCDec(dtrEc("ec_colli"))
                .Input.dQuant = NTSCDec(dtrEc("ec_quant"))

                'Verifico il richiama chiamata (Outlet)
                .Input.bConsideraPrezziUnmis = True
                ' Prices per unit of measure apply only when the row's ec_umprz is "S".
                .Input.bPrezziPerUnmis = (NTSCStr(dtrEc("ec_umprz")) = "S")

                'Ver. 4.0.1.1
                .Input.nClscar = nClascon
                'Ver. 3.1.2.3A inizio
                .Input.nClscan = nClscan
                'Ver. 3.1.2.3A fine
                .Input.strPrzNet = NTSCStr(dtrEc("ec_flprznet"))
                .Input.nClprar = NTSCInt(dttArt.Rows(0).Item("ar_claprov"))
                ' Unlike the other class values, nClpran is taken from class state and not from a
                ' parameter or a table.
                .Input.nClpran = nClpran

                'Ver. 3.1.2.3B inizio
                .Input.nCodage1 = NTSCInt(dttEt.Rows(0).Item("et_codagen"))
                .Input.nCodage2 = NTSCInt(dttEt.Rows(0).Item("et_codagen2"))
                ' The row's current six discounts and the header's two are passed in with its
                ' current price, so the search starts from the values already on the row.
                .Input.dSconto1 = NTSCDec(dtrEc("ec_scont1"))
                .Input.dSconto2 = NTSCDec(dtrEc("ec_scont2"))
                .Input.dSconto3 = NTSCDec(dtrEc("ec_scont3"))
                .Input.dSconto4 = NTSCDec(dtrEc("ec_scont4"))
                .Input.dSconto5 = NTSCDec(dtrEc("ec_scont5"))
                .Input.dSconto6 = NTSCDec(dtrEc("ec_scont6"))
                .Input.dScontT1 = NTSCDec(dttEt.Rows(0).Item("et_scont1"))
                .Input.dScontT2 = NTSCDec(dttEt.Rows(0).Item("et_scont2"))
                'Ver. 3.1.2.3B fine
                .Input.dPrezzo = NTSCDec(dtrEc("ec_prezzo"))

            End With

        Catch ex As Exception

            ' This same error pattern closes every method in the file.
            If GestErrorCallThrow() = True Then
                Throw (New NTSException(GestError(ex, Me)))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))

        End Try

        ' The caller owns the returned object and passes it on to the Setta methods.
        Return oCondCommerciali

    End Function

    'Ver. 4.0.4.2.13 Inizio
    Public Overridable Sub SettaCondCommerciali_SettaPrezzo(ByVal oCondCommerciali As NTSCondCommerciali, _
            ByVal dtrEc As DataRow, ByVal lTipoOperaz As Integer, ByVal dttArt As DataTable)
        ' dCoeffIva is passed to ScorporaIva below and is not read again in this method.
        Dim dCoeffIva As Decimal

        Try

            With oCondCommerciali

                ' Operation type 0 takes the price found by the search. Any other value copies the
                ' row's own ec_prezzo into the output, so the routing below reworks the row's
                ' existing price instead of a looked-up one.
                If lTipoOperaz = 0 Then
                    Me.nPrperqta = .OutputPrezzo.nPerqta
                    ' This plain assignment is what remains when dttList has no rows.
                    dtrEc("ec_prelist") = .OutputPrezzo.dPrelist

                    'Verifico se il listino di riferimento prevede iva o meno
                    If dttList.Rows.Count > 0 Then
                        ' VAT is added when a VAT-inclusive list price is wanted and the list does
                        ' not store VAT. VAT is removed when a net list price is wanted and the
                        ' list stores VAT. The first case uses the row's ec_codiva and the second
                        ' the article's ar_codiva.
                        If Me.bPrelistIvato = True Then
                            'Verifico se il listino memorizza gia' gli importi ivati o meno
                            If NTSCStr(dttList.Rows(0).Item("tb_ivato")) = "S" Then
                                dtrEc("ec_prelist") = .OutputPrezzo.dPrelist
                            Else
                                dtrEc("ec_prelist") = AggiungiIva(.OutputPrezzo.dPrelist, NTSCInt(dtrEc("ec_codiva")))
                            End If
                        Else
                            'Verifico se il listino memorizza gia' gli importi ivati o meno
                            If NTSCStr(dttList.Rows(0).Item("tb_ivato")) = "S" Then
                                'Lo scorporo
                                dtrEc("ec_prelist") = ScorporaIva(.OutputPrezzo.dPrelist, NTSCInt(dttArt.Rows(0).Item("ar_codiva")), dCoeffIva)

                            Else
                                dtrEc("ec_prelist") = .OutputPrezzo.dPrelist
                            End If

                        End If

                    End If


                Else
                    .OutputPrezzo.dPrezzo = NTSCDec(dtrEc("ec_prezzo"))
                    .OutputPrezzo.strPrzNet = oCondCommerciali.Input.strPrzNet
                End If


                ' Price routing has four cases when a list row exists. Type "S" is handled as a
                ' special price. Next, the list's tb_ivato is matched against the header's
                ' et_scorpo; for example, "S" and "S" goes to ListinoIva_Scorporo. A list with VAT
                ' and no header scorporo goes to ListinoIva_NoScorporo, and the rest go to
                ' ListinoNoIva_Scorporo.
                If dttList.Rows.Count > 0 Then
                    If .OutputPrezzo.strTipoval = "S" Then
                        If NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "S" Then
                            SettaPrezzo_PrezzoSpeciale_Scorporo(.OutputPrezzo.dPrezzo, dtrEc)
                        Else
                            SettaPrezzo_PrezzoSpeciale_NoScorporo(.OutputPrezzo.dPrezzo, dtrEc, NTSCInt(dttArt.Rows(0).Item("ar_codiva")))
                        End If
                    ElseIf NTSCStr(dttList.Rows(0).Item("tb_ivato")) = NTSCStr(dttEt.Rows(0).Item("et_scorpo")) Then
                        If dttEt.Rows(0).Item("et_scorpo").ToString = "S" Then
                            SettaPrezzo_ListinoIva_Scorporo(.OutputPrezzo.dPrezzo, dtrEc, NTSCInt(dttArt.Rows(0).Item("ar_codiva")), lTipoOperaz)
                        Else
                            SettaPrezzo_ListinoNoIva_NoScorporo(.OutputPrezzo.dPrezzo, dtrEc)
                        End If
                    ElseIf NTSCStr(dttList.Rows(0).Item("tb_ivato")) = "S" Then
                        SettaPrezzo_ListinoIva_NoScorporo(.OutputPrezzo.dPrezzo, dtrEc, NTSCInt(dttArt.Rows(0).Item("ar_codiva")), lTipoOperaz)
                    Else
                        SettaPrezzo_ListinoNoIva_Scorporo(.OutputPrezzo.dPrezzo, dtrEc)
                    End If

                Else
                    ' Without a list row, the price is always handled as a special price, split
                    ' only on the header's scorporo flag.
                    If NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "S" Then
                        SettaPrezzo_PrezzoSpeciale_Scorporo(.OutputPrezzo.dPrezzo, dtrEc)
                    Else
                        SettaPrezzo_PrezzoSpeciale_NoScorporo(.OutputPrezzo.dPrezzo, dtrEc, NTSCInt(dttArt.Rows(0).Item("ar_codiva")))
                    End If

                End If

                ' The net-price flag follows the output. On a non-zero operation type, that is the
                ' strPrzNet value the input took from the row.
                dtrEc("ec_flprznet") = .OutputPrezzo.strPrzNet

                'Ver. 4.0.6.0.7 Inizio
                dtrEc("ec_flprzmod") = "N"
                'Ver. 4.0.6.0.7 Fine

                'ver. 3.2.0.5
                SettaCondCommerciali_SettaPrezzoListino(dtrEc)

            End With


        Catch ex As Exception

            If GestErrorCallThrow() = True Then
                Throw (New NTSException(GestError(ex, Me)))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))

        Finally

            'Ver. 4.0.4.2.13 Inizio
            If bForzaLetturaPrezziQta = True Then
                ' The Finally block runs even after an error, and when bForzaLetturaPrezziQta is
                ' set it overrides the nPrperqta taken from the output.
                Me.nPrperqta = 2
            End If
            'Ver. 4.0.4.2.13 Fine

        End Try

    End Sub
    '*************************
    'ver. 3.2.0.5
    Public Overridable Sub SettaCondCommerciali_SettaPrezzoListino(ByVal dtrEc As DataRow)
        Dim oCondCommerciali As NTSCondCommerciali

        Try

            ' Nothing happens unless strVisMemList1 is "S". In that case the list nVisMemNumList
            ' is searched separately and its result overwrites the ec_prelist already set by
            ' SettaPrezzo.
            If strVisMemList1 = "S" Then

                ' This new object asks only for a price, since its bCalcolaPrezzo flag alone is
                ' set.
                oCondCommerciali = IstanziaNTSCondCommerciali
                oCondCommerciali.bCalcolaPrezzo = True

                With oCondCommerciali
                    .Input.strDitta = strDittaCorrente
                    .Input.strCodart = NTSCStr(dtrEc("ec_codart"))
                    .Input.nListino = nVisMemNumList
                    .Input.bGestionePrezzi = bGestionePrezzi
                    .Input.strUnmis = NTSCStr(dtrEc("ec_unmis"))
                    .Input.strUmp = NTSCStr(dtrEc("ec_ump"))
                    .Input.nFase = NTSCInt(dtrEc("ec_fase"))
                    .Input.strTipoval = "P"
                    .Input.bConspromo = True
                    ' This repeats the promotion rules of PreparaInformazioni, except that bRetail
                    ' is set to False explicitly outside GPE mode.
                    If Me.bModGPE = True Then
                        .Input.nCodpromo = -1
                        .Input.bRetail = True
                    Else
                        .Input.nCodpromo = NTSCInt(dtrEc("ec_codtpro"))
                        .Input.bRetail = False
                    End If
                    .Input.dtDatdoc = NTSCDate(dttEt.Rows(0).Item("et_datcom"))
                    .Input.dColli = NTSCDec(dtrEc("ec_colli"))
                    .Input.dQuant = NTSCDec(dtrEc("ec_quant"))

                    .Input.bConsideraPrezziUnmis = True
                    .Input.bPrezziPerUnmis = (NTSCStr(dtrEc("ec_umprz")) = "S")

                End With

                ' Unlike PreparaInformazioni, this method runs the search itself through oCleComm.
                oCleComm.CercaCondCommerciali(oCondCommerciali)

                With oCondCommerciali

                    ' Modifica: inizio
                    If .OutputPrezzo.dPrelist = 0 Then
                        ' A zero list price falls back to the price found. For example, dPrelist 0
                        ' with dPrezzo 12.50 stores 12.50.
                        .OutputPrezzo.dPrelist = .OutputPrezzo.dPrezzo
                    End If
                    ' Modifica: fine

                    If dttEt.Rows(0).Item("et_scorpo").ToString = "S" And Me.bPrelistIvato = False Then
                        'Lo scorporo
                        dtrEc("ec_prelist") = ScorporaIva(.OutputPrezzo.dPrelist, NTSCInt(dtrEc("ec_codiva")))
                    Else
                        ' VAT is stripped, using the row's ec_codiva, only when the header uses
                        ' scorporo and a net list price is wanted.
                        dtrEc("ec_prelist") = .OutputPrezzo.dPrelist
                    End If

                End With

            End If


        Catch ex As Exception

            If GestErrorCallThrow() = True Then
                Throw (New NTSException(GestError(ex, Me)))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))

        End Try

    End Sub
    '*************************
    Public Overridable Sub SettaCondCommerciali_SettaSconti(ByVal oCondCommerciali As NTSCondCommerciali, ByVal dtrEc As DataRow)

        Try

            With oCondCommerciali
                ' All six discounts are overwritten from the output and their modified flags are
                ' reset to "N", so the row no longer counts them as edited by hand.
                dtrEc("ec_scont1") = .OutputSconti.dSconto1
                dtrEc("ec_scont2") = .OutputSconti.dSconto2
                dtrEc("ec_scont3") = .OutputSconti.dSconto3
                dtrEc("ec_scont4") = .OutputSconti.dSconto4
                dtrEc("ec_scont5") = .OutputSconti.dSconto5
                dtrEc("ec_scont6") = .OutputSconti.dSconto6
                dtrEc("ec_flsc1mod") = "N"
                dtrEc("ec_flsc2mod") = "N"
                dtrEc("ec_flsc3mod") = "N"
                dtrEc("ec_flsc4mod") = "N"
                dtrEc("ec_flsc5mod") = "N"
                dtrEc("ec_flsc6mod") = "N"

                'Ver. 4.0.4.2.13 Inizio
                If bForzaLetturaScontiQta = True Then
                    ' When bForzaLetturaScontiQta is set, the value 2 replaces whatever the search
                    ' returned.
                    nScperqta = 2
                Else
                    nScperqta = .OutputSconti.nPerqta
                End If
                'Ver. 4.0.4.2.13 Fine

            End With

        Catch ex As Exception

            If GestErrorCallThrow() = True Then
                Throw (New NTSException(GestError(ex, Me)))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))

        End Try

    End Sub
    Public Overridable Sub SettaCondCommerciali_SettaProvv(ByVal oCondCommerciali As NTSCondCommerciali, ByVal dtrEc As DataRow)

        Try

            With oCondCommerciali
                'ver. 2.27.a
                If .OutputProvvAgente1.dVprovv <> 0 Then
                    dtrEc("ec_provv") = .OutputProvvAgente1.dVprovv
                Else
                    dtrEc("ec_provv") = .OutputProvvAgente1.dProvv
                End If
                dtrEc("ec_flprov1mod") = "N"
                ' An error text from the search is raised as a remote event, but the values
                ' already written are kept and processing continues.
                If .OutputProvvAgente1.strError <> "" Then ThrowRemoteEvent(New NTSEventArgs("", .OutputProvvAgente1.strError))
            End With
            With oCondCommerciali
                'ver. 2.27.a
                If NTSCDec(dtrEc("ec_provv")) = 0 And .OutputProvvAgente2.dVprovv <> 0 Then
                    dtrEc("ec_flstat") = "S"
                    dtrEc("ec_provv2") = .OutputProvvAgente2.dVprovv
                Else
                    dtrEc("ec_provv2") = .OutputProvvAgente2.dProvv
                End If
                dtrEc("ec_flprov2mod") = "N"
                ' Agent 2 errors are reported the same way, after its values have been written.
                If .OutputProvvAgente2.strError <> "" Then ThrowRemoteEvent(New NTSEventArgs("", .OutputProvvAgente2.strError))
            End With


        Catch ex As Exception

            If GestErrorCallThrow() = True Then
                Throw (New NTSException(GestError(ex, Me)))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))

        End Try


    End Sub
    'Ver. 4.0.4.2.13 Fine
#End Region

End Class
