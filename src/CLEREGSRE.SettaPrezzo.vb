' Prices a document body row and keeps its net, gross and list-price columns consistent with the
' header's VAT-separation flag and the price list's VAT-included flag. SettaPrezzo gets the price
' from oCleComm.CercaPrezzo and passes it to one of the SettaPrezzo_* helpers, which write
' ec_prezzo and ec_preziva with AggiungiIva and ScorporaIva; it then recalculates totals and
' refreshes the row. The methods share the header row dttEt.Rows(0), the price list table dttList
' and flags such as bModGPE, bPrelistIvato and bInValidazArtico. Alongside this, pending edits on
' a shared body row can be undone, and kit lines are written after a kit row is inserted. Every
' method handles errors through GestErrorCallThrow: it either throws an NTSException or raises a
' remote event and returns with its preset result.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD

Partial Public Class CLEREGSRE
    Inherits CLERECORE



    ''' <summary>
    ''' Undoes uncommitted changes on one row of the shared CORPO table. nRow indexes the rows that
    ''' match strFilter, in the order Select returns them, not the whole table. An index beyond the
    ''' number of matches throws, ends in the handler and leaves the result False.
    ''' </summary>
    Overridable Function RecordRipristina(ByVal nRow As Integer, ByVal strFilter As String) As Boolean

        RecordRipristina = False

        Try

            'prova ad eseguire la ripristina sullo shared
            dsShared.Tables("CORPO").Select(strFilter)(nRow).RejectChanges()

            RecordRipristina = True

        Catch ex As Exception

            ' GestErrorCallThrow decides whether the error is thrown as an NTSException or sent to
            ' the client as a remote event; in the second case the method simply returns its
            ' preset result.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If

        End Try

    End Function

    ''' <summary>
    ''' After a body row is inserted, finds it in dttEc by ec_riga and writes the component lines
    ''' for kit rows. Returns True only if this finished without error.
    ''' </summary>
    Overridable Function CorpoAfterInsert(ByVal nRow As Integer) As Boolean

        CorpoAfterInsert = False

        Try

            Dim dtrRow As System.Data.DataRow
            ' Takes the first row with that ec_riga; if there is none, the index throws and the
            ' method returns False through the handler.
            dtrRow = dttEc.Select("ec_riga = " & nRow)(0)

            ' Both "A" and "S" trigger ScriviRigheKit; any other value skips it, including DBNull,
            ' which ToString turns into an empty string.
            If dtrRow("ec_flkit").ToString = "A" Or dtrRow("ec_flkit").ToString = "S" Then
                ScriviRigheKit(dtrRow)
            End If

            CorpoAfterInsert = True

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If

        End Try

    End Function


    ''' <summary>
    ''' Fills a body row's price. With lTipoOperaz 0 the price and the list price are looked up
    ''' again; any other value reuses the row's current ec_prezzo and only re-derives net and gross.
    ''' When strVisMemList1 is "S", ec_prelist is then replaced with the price from list
    ''' nVisMemNumList.
    ''' </summary>
    Overridable Sub SettaPrezzo(ByRef dtrEC As System.Data.DataRow, ByVal strCodart As String, ByVal strVisMemList1 As String, ByVal nVisMemNumList As Integer, Optional ByVal lTipoOperaz As Integer = 0)

        Dim dPrz00 As Decimal
        Dim dPrz99 As Decimal
        Dim dPrzIva00 As Decimal
        Dim dPrzIva99 As Decimal
        Dim dPrzunità As Decimal

        ' Receives the second lookup's quantity-price argument, so that the member nPrperqta keeps
        ' what the first lookup passed it.
        Dim nPrperqtaApp As Integer
        Dim lTpro00 = 0
        Dim lFase00 As Integer
        Dim lTpro99 As Integer
        Dim strPrzNetto00 As String
        Dim strPrzNetto99 As String = ""
        Dim strOper00 As String = ""
        Dim lListino99 As Integer
        Dim dtTmp As New DataTable

        Try

            ' Nothing is priced when the code is blank, the serial contains "VVVVV", the row is a
            ' gift card (handled by SettaPrezzoGiftCard), the row is a kit parent or ec_ornum is
            ' above zero; the Finally block still runs on these exits.
            If strCodart.Trim = "" Then Exit Sub
            If NTSCStr(dtrEC("ec_matric")).Contains("VVVVV") Then Exit Sub


            If NTSCStr(dtrEC("xxo_gift")) = "S" Then
                SettaPrezzoGiftCard(dtrEC)
                Exit Sub
            End If


            'SE Articolo Padre NON Setto prezzi
            If dtrEC("ec_flkit").ToString = "A" Then
                Exit Sub
            End If

            'quando bModGPE è true (in GPE) non va letto il tipo prezzo specifico per il cliente
            If bModGPE Then
                ' -1 replaces the row's ec_codtpro as the customer price type passed to every
                ' CercaPrezzo call.
                lTpro99 = -1
            Else
                lTpro99 = NTSCInt(dtrEC("ec_codtpro"))
            End If

            If NTSCInt(dtrEC("ec_ornum")) > 0 Then Exit Sub
            ' A nonzero promotional list on the row takes precedence over the header list; for
            ' example, xxo_listpromo 5 prices from list 5 whatever et_listino holds.
            If NTSCInt(dtrEC("xxo_listpromo")) = 0 Then lListino99 = NTSCInt(dttEt.Rows(0).Item("et_listino")) Else lListino99 = NTSCInt(dtrEC("xxo_listpromo"))

            strPrzNetto00 = NTSCStr(dtrEC("ec_flprznet"))

            'TROVA IL PREZZO E IL TIPO PREZZO
            ValidaCodiceArticolo(NTSCStr(dtrEC("ec_codart")), "", dtTmp)

            'scarica la combo sulla struttura, perchè potrebbe essere stato cambiato il listino testata.
            GetListino(lListino99)

            If lTipoOperaz = 0 Then

                ' Unless ec_umprz is "S", the price is looked up for ec_ump (or for no unit when
                ' bGestionePrezzi is off) with ec_quant as quantity; a failed lookup forces dPrz00
                ' to 0.
                If dtrEC("ec_umprz").ToString <> "S" Then
                    If Not oCleComm.CercaPrezzo(strDittaCorrente, strCodart, lTpro00, NTSCInt(dttEt.Rows(0).Item("et_conto")), lListino99, NTSCStr(IIf(bGestionePrezzi, NTSCStr(dtrEC("ec_ump")), "")), NTSCInt(dtrEC("ec_fase")), "P", True, lTpro99, 0, NTSCDate(dttEt.Rows(0).Item("et_datcom")), 0, NTSCDec(dtrEC("ec_quant")), dPrz00, dPrz99, lFase00, strPrzNetto00, nPrperqta, dPrzIva00, dPrzIva99, dPrzunità, strOper00, strPrzNetto99, " ", Nothing, Nothing) Then dPrz00 = 0
                Else
                    ' For price-by-unit rows the lookup is first made in ec_unmis with ec_colli as
                    ' quantity. If that yields 0, it is repeated in ec_ump with ec_quant, and any
                    ' nonzero results are converted to ec_unmis by ConvertiPrezzoperUM.
                    If Not oCleComm.CercaPrezzo(strDittaCorrente, strCodart, lTpro00, NTSCInt(dttEt.Rows(0).Item("et_conto")), lListino99, dtrEC("ec_unmis").ToString, NTSCInt(dtrEC("ec_fase")), "P", True, lTpro99, 0, NTSCDate(dttEt.Rows(0).Item("et_datcom")), 0, NTSCDec(dtrEC("ec_colli")), dPrz00, dPrz99, lFase00, strPrzNetto00, nPrperqta, dPrzIva00, dPrzIva99, dPrzunità, strOper00, strPrzNetto99, " ", Nothing, Nothing) Then dPrz00 = 0
                    If dPrz00 = 0 Then
                        If Not oCleComm.CercaPrezzo(strDittaCorrente, strCodart, lTpro00, NTSCInt(dttEt.Rows(0).Item("et_conto")), lListino99, dtrEC("ec_ump").ToString, NTSCInt(dtrEC("ec_fase")), "P", True, lTpro99, 0, NTSCDate(dttEt.Rows(0).Item("et_datcom")), 0, NTSCDec(dtrEC("ec_quant")), dPrz00, dPrz99, lFase00, strPrzNetto00, nPrperqta, dPrzIva00, dPrzIva99, dPrzunità, strOper00, strPrzNetto99, " ", Nothing, Nothing) Then dPrz00 = 0
                        If dPrz99 <> 0 Then oCleComm.ConvertiPrezzoperUM(strDittaCorrente, strCodart, dtrEC("ec_unmis").ToString, dPrz99, 0)
                        If dPrz00 <> 0 Then oCleComm.ConvertiPrezzoperUM(strDittaCorrente, strCodart, dtrEC("ec_unmis").ToString, dPrz00, 0)
                    End If
                End If

                ' Default list price, re-derived below when a list row exists. With bPrelistIvato,
                ' a VAT-excluded list gets VAT added at the row's ec_codiva. Without it, a
                ' VAT-included list has VAT removed at the article's ar_codiva. The matching cases
                ' keep dPrz99.
                dtrEC("ec_prelist") = dPrz99

                If dttList.Rows.Count > 0 Then
                    If bPrelistIvato Then
                        If NTSCStr(dttList.Rows(0).Item("tb_ivato")) = "S" Then
                            'LISTINO COMPRENDE L'IVA 
                            'SETTO IL PREZZO LISTINO SENZA MODIFICARE NULLA
                            dtrEC("ec_prelist") = dPrz99
                        Else
                            'LISTINO NON COMPRENDE IVA
                            'DEVO AGGIUNGERE L'IVA AL PREZZO LISTINO
                            dtrEC("ec_prelist") = AggiungiIva(dPrz99, NTSCInt(dtrEC("ec_codiva")))
                        End If
                    Else

                        If NTSCStr(dttList.Rows(0).Item("tb_ivato")) = "S" Then
                            'LISTINO COMPRENDE L'IVA 
                            'MA IL PARAMETRO DEL PREZZO LISTINO NON M'INTERESSA. SCORPORO  SEMPRE
                            dtrEC("ec_prelist") = ScorporaIva(dPrz99, NTSCInt(dtTmp.Rows(0).Item("ar_codiva")), 0)
                        Else
                            'LISTINO NON COMPRENDE IVA
                            'SETTO IL PREZZO LISTINO SENZA MODIFICARE NULLA
                            dtrEC("ec_prelist") = dPrz99
                        End If
                    End If
                End If

            Else
                ' In recalculation mode the price already on the row is reused, and strPrzNetto99
                ' stays empty, so the special net-price branch below is not taken.
                dPrz00 = NTSCDec(dtrEC("ec_prezzo"))
            End If

            'aggiornamento alle impostazione della combo
            If dttList.Rows.Count > 0 Then
                ' A net special price from the lookup ignores the list's VAT flag and is handled
                ' according to the header's et_scorpo alone.
                If strPrzNetto99 = "S" Then
                    If NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "S" Then
                        'RITORNA IL PREZZO PRESUNTAMENTE IVATO IN PREZZONETTO SCORPORATO
                        Call SettaPrezzo_PrezzoSpeciale_Scorporo(dPrz00, dtrEC)
                    Else
                        'RITORNA IL PREZZO PRESUNTAMENTE IVATO IN PREZZONETTO NON SCORPORATO
                        SettaPrezzo_PrezzoSpeciale_NoScorporo(dPrz00, dtrEC, NTSCInt(dtTmp.Rows(0).Item("ar_codiva")))
                    End If
                Else
                    ' When list (tb_ivato) and header (et_scorpo) carry the same flag, "S" on both
                    ' goes to ListinoIva_Scorporo and any other shared value goes to
                    ' ListinoNoIva_NoScorporo. When the flags differ, "S" on the list selects
                    ' ListinoIva_NoScorporo and anything else selects ListinoNoIva_Scorporo.
                    If NTSCStr(dttList.Rows(0).Item("tb_ivato")) = NTSCStr(dttEt.Rows(0).Item("et_scorpo")) Then
                        'stessi parametri
                        '-->se il listino comprende l'iva e imponibile scorporato oppure il listino non comprende IVA e imp. non scorporato
                        If dttEt.Rows(0).Item("et_scorpo").ToString = "S" Then
                            Call SettaPrezzo_ListinoIva_Scorporo(dPrz00, dtrEC, NTSCInt(dtTmp.Rows(0).Item("ar_codiva")), lTipoOperaz)
                        Else
                            Call SettaPrezzo_ListinoNoIva_NoScorporo(dPrz00, dtrEC)
                        End If

                    Else
                        '-->se il listino comprende l'iva e imponibile non scorporato oppure il listino non comprende iva ed imp scorporato       
                        If NTSCStr(dttList.Rows(0).Item("tb_ivato")) = "S" Then
                            SettaPrezzo_ListinoIva_NoScorporo(dPrz00, dtrEC, NTSCInt(dtTmp.Rows(0).Item("ar_codiva")), lTipoOperaz)
                        Else
                            SettaPrezzo_ListinoNoIva_Scorporo(dPrz00, dtrEC)
                        End If
                    End If
                End If
            Else
                ' With no list row, the price is treated as a special price and handled by
                ' et_scorpo alone.
                If NTSCStr(dttEt.Rows(0).Item("et_scorpo")) = "S" Then
                    Call SettaPrezzo_PrezzoSpeciale_Scorporo(dPrz00, dtrEC)
                Else
                    SettaPrezzo_PrezzoSpeciale_NoScorporo(dPrz00, dtrEC, NTSCInt(dtTmp.Rows(0).Item("ar_codiva")))
                End If
            End If


            ' Written before the optional second lookup reuses strPrzNetto00, so the row keeps the
            ' flag as it stood after the main lookup.
            dtrEC("ec_flprznet") = strPrzNetto00


            ' Second lookup on list nVisMemNumList, passing 0 for the price-type and account
            ' arguments. It changes only ec_prelist, because ec_prezzo and ec_preziva were already
            ' written above.
            If strVisMemList1 = "S" Then
                If dtrEC("ec_umprz").ToString <> "S" Then
                    If Not oCleComm.CercaPrezzo(strDittaCorrente, strCodart, 0, 0, nVisMemNumList, NTSCStr(IIf(bGestionePrezzi, NTSCStr(dtrEC("ec_ump")), "")), NTSCInt(dtrEC("ec_fase")), "P", True, lTpro99, 0, NTSCDate(dttEt.Rows(0).Item("et_datcom")), 0, NTSCDec(dtrEC("ec_quant")), dPrz00, dPrz99, lFase00, strPrzNetto00, nPrperqtaApp, dPrzIva00, dPrzIva99, dPrzunità, strOper00, strPrzNetto99, " ", Nothing, Nothing) Then dPrz00 = 0
                Else
                    If Not oCleComm.CercaPrezzo(strDittaCorrente, strCodart, 0, 0, nVisMemNumList, dtrEC("ec_unmis").ToString, NTSCInt(dtrEC("ec_fase")), "P", True, lTpro99, 0, NTSCDate(dttEt.Rows(0).Item("et_datcom")), 0, NTSCDec(dtrEC("ec_colli")), dPrz00, dPrz99, lFase00, strPrzNetto00, nPrperqtaApp, dPrzIva00, dPrzIva99, dPrzunità, strOper00, strPrzNetto99, " ", Nothing, Nothing) Then dPrz00 = 0
                    If dPrz00 = 0 Then
                        If Not oCleComm.CercaPrezzo(strDittaCorrente, strCodart, 0, 0, nVisMemNumList, dtrEC("ec_ump").ToString, NTSCInt(dtrEC("ec_fase")), "P", True, lTpro99, 0, NTSCDate(dttEt.Rows(0).Item("et_datcom")), 0, NTSCDec(dtrEC("ec_quant")), dPrz00, dPrz99, lFase00, strPrzNetto00, nPrperqtaApp, dPrzIva00, dPrzIva99, dPrzunità, strOper00, strPrzNetto99, " ", Nothing, Nothing) Then dPrz00 = 0
                        If dPrz99 <> 0 Then oCleComm.ConvertiPrezzoperUM(strDittaCorrente, strCodart, dtrEC("ec_unmis").ToString, dPrz99, 0)
                        If dPrz00 <> 0 Then oCleComm.ConvertiPrezzoperUM(strDittaCorrente, strCodart, dtrEC("ec_unmis").ToString, dPrz00, 0)
                    End If
                End If

                ' If that list yields no list price, the price it found is used as the list price.
                If dPrz99 = 0 Then
                    dPrz99 = dPrz00
                End If

                'Se l'imponibile è scorporato e il prezzo listino non è ivato, SCORPORA L'IVATO
                If dttEt.Rows(0).Item("et_scorpo").ToString = "S" And Not bPrelistIvato Then
                    dtrEC("ec_prelist") = ScorporaIva(dPrz99, NTSCInt(dtrEC("ec_codiva")), 0)
                Else
                    dtrEC("ec_prelist") = dPrz99
                End If

            End If


            ' While bInValidazArtico is set, neither the totals nor the row display are refreshed
            ' here.
            If Not bInValidazArtico Then

                CalcolaTotali()

                'chiamata refresh sulle riga 
                SettaValoriRiga(dtrEC)

            End If

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If

        Finally

            ' Runs on every exit, including early Exit Sub and errors, and sets nPrperqta to 2
            ' when bForzaLetturaPrezziQta is on, overriding what the lookup passed it.
            If bForzaLetturaPrezziQta Then nPrperqta = 2

        End Try

    End Sub



    ''' <summary>
    ''' Gross price: the VAT share (price times AliquotaIva over 100) is passed through ArrDbl with
    ''' oApp.NDecImporti decimals and added to the price. For example, 100 at rate 22 gives a share
    ''' of 22 and returns 122. Returns 0 when an error is reported without throwing.
    ''' </summary>
    Overridable Function AggiungiIva(ByVal dPrezzo As Decimal, ByVal lCodIva As Integer) As Decimal

        Try

            AggiungiIva = dPrezzo + (ArrDbl((dPrezzo * AliquotaIva(lCodIva)) / 100, oApp.NDecImporti))

        Catch ex As Exception


            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If

            AggiungiIva = 0

        End Try

    End Function


    ''' <summary>
    ''' Net price obtained from oCldCore.Scorporo, using the decimals given by TrovaNdecSuPrzUn(0).
    ''' dIva is cleared and passed along with the result; every caller in this class passes a
    ''' literal 0 for it. Returns 0 when an error is reported without throwing.
    ''' </summary>
    Overridable Function ScorporaIva(ByVal dPrezzo As Decimal, ByVal lCodIva As Integer, Optional ByRef dIva As Decimal = 0) As Decimal

        Dim dScorporo As Decimal

        Try

            dScorporo = 0
            dIva = 0

            oCldCore.Scorporo(dPrezzo, lCodIva, dScorporo, dIva, oCldCore.TrovaNdecSuPrzUn(0))
            ScorporaIva = dScorporo

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If

            ScorporaIva = 0

        End Try

    End Function

    'La combo contiene prezzi netti: dPrezzo ha forse un valore diverso al prezzo netto della combo che è un 
    'prezzo presuntamente ivato. E' stato imputato questo valore nella colonna riga anche se crea errore, l'importante è far vedere
    'il prezzo della combo nella griglia 
    Overridable Sub SettaPrezzo_ListinoNoIva_NoScorporo(ByRef dPrezzo As Decimal, ByRef dtrEc As DataRow)

        Try

            ' With neither VAT in the list nor separation in the header, the gross column is
            ' zeroed and the found price goes straight to ec_prezzo.
            dtrEc("ec_preziva") = 0
            dtrEc("ec_prezzo") = dPrezzo

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If

        End Try

    End Sub


    ''' <summary>
    ''' The list includes VAT but the header does not separate it, so only a net price is stored and
    ''' ec_preziva is zeroed. A fresh lookup (lTipoOperaz 0) has VAT removed at the article code
    ''' lCodiva; a recalculation keeps the row's existing net.
    ''' </summary>
    Overridable Sub SettaPrezzo_ListinoIva_NoScorporo(ByRef dPrezzo As Decimal, ByRef dtrEc As DataRow, ByVal lCodiva As Integer, ByVal lTipoOperaz As Integer)

        Try


            dtrEc("ec_preziva") = 0

            If lTipoOperaz = 0 Then
                'iva nulla
                dtrEc("ec_prezzo") = ScorporaIva(dPrezzo, lCodiva, 0)
            Else
                dtrEc("ec_prezzo") = dPrezzo
            End If


        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If

        End Try

    End Sub

    Overridable Sub SettaPrezzo_ListinoNoIva_Scorporo(ByRef dPrezzo As Decimal, ByRef dtrEc As DataRow)

        Try

            ' The net is stored as found and the gross is derived from it.
            dtrEc("ec_prezzo") = dPrezzo
            ' The gross uses the row's ec_codiva, not the article code; for example, a net of 100
            ' at rate 10 gives 110.
            dtrEc("ec_preziva") = AggiungiIva(dPrezzo, NTSCInt(dtrEc("ec_codiva")))

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If

        End Try

    End Sub


    ''' <summary>
    ''' Both list and header work with VAT. On a fresh lookup, the net is the list price less VAT at
    ''' the article rate lCodiva, and the list gross is kept unless the row's ec_codiva differs. In
    ''' that case the gross is rebuilt from the net at the row's rate: a net of 100 with row rate 10
    ''' gives 110 rather than the list's 122. Because dPrezzo is ByRef, the caller's variable
    ''' receives that rebuilt gross.
    ''' </summary>
    Overridable Sub SettaPrezzo_ListinoIva_Scorporo(ByRef dPrezzo As Decimal, ByRef dtrEc As DataRow, ByVal lCodiva As Integer, ByVal lTipoOperaz As Integer)

        Try

            If lTipoOperaz = 0 Then
                dtrEc("ec_prezzo") = ScorporaIva(dPrezzo, lCodiva, 0)
                If lCodiva <> NTSCInt(dtrEc("ec_codiva")) Then dPrezzo = AggiungiIva(NTSCDec(dtrEc("ec_prezzo")), NTSCInt(dtrEc("ec_codiva")))
                dtrEc("ec_preziva") = dPrezzo
            Else
                ' Recalculation keeps the existing net and re-derives the gross at the row's VAT
                ' code.
                dtrEc("ec_prezzo") = dPrezzo
                dtrEc("ec_preziva") = AggiungiIva(dPrezzo, NTSCInt(dtrEc("ec_codiva")))
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Sub


End Class 'CLEREGSRE
