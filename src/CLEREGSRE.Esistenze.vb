' Checks a document's lines before it is saved so that no article's stock on its warehouse becomes
' negative, and wraps the calls that read and update document numbering and the stock availability
' lookup. CheckEsistFinale groups the stock-decreasing lines of dttEc per article and warehouse,
' asks oCldGsre for the stock row, and compares the stock with the summed movement. Depending on
' strTestEsist it then asks for confirmation, asks for a password, or blocks the save. LegNuma and
' AggNuma apply the same document-type mapping, so reading and updating a number always use the
' same counter. Every method routes its errors through GestErrorCallThrow, which decides whether
' the error is thrown or raised as a remote event.
Option Strict Off
Option Explicit On

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    ''' <summary>
    ''' Returns True when saving may go on and False when it must stop. When an error is raised as
    ''' an event instead of thrown, nothing has assigned the result, so the function returns its
    ''' default False.
    ''' </summary>
    Public Overridable Function CheckEsistFinale() As Boolean
        '**************************************************
        '*  CheckEsistFinale
        '**************************************************
        'Controlla che il documento che sto salvando non renda 
        'l'esistenza finale negativa

        Dim oArt As New CLEGROUPBY
        Dim dttArt As New DataTable
        Dim dttGiacenza As New DataTable
        Dim esistNo As Decimal
        Dim impegNo As Decimal
        Dim ordinNo As Decimal
        Dim prenotNo As Decimal
        Dim TotEsistFinale As Decimal

        Dim i As Integer
        Dim xdr As DataRow
        Dim xdrSel As DataRow()
        Dim cErr As String

        Dim myEvent As NTSEventArgs
        Dim rc As String

        Dim msg As String
        Dim bChiarimento As String = ""
        Dim MagazStep As Integer
        Dim MagazSec As Boolean

        Dim sTctaglia As String = ""

        Try

            ' Only new documents and documents of type "C" are checked; any other existing
            ' document passes straight away.
            If Not bNew And strTipo <> "C" Then
                'A causa di piccole problematiche ho reso possibile il D.D.T. alla Stampa e Fattura Definitiva
                CheckEsistFinale = True
                Exit Function
            End If
            ' Only modes A (ask), B (block) and P (password) run the check; any other value
            ' disables it.
            If strTestEsist.ToUpper <> "A" And strTestEsist.ToUpper <> "B" And strTestEsist.ToUpper <> "P" Then
                CheckEsistFinale = True
                Exit Function
            End If

            ' With per-size checking ("T"), ec_tctaglia is added both to the selected columns and
            ' to the grouping, so each size is totalled on its own.
            If strTestEsistArtTc = "T" Then bChiarimento = ", ec_tctaglia"

            ' First grouping: lines whose xxo_esist is negative (they lower the primary
            ' warehouse), excluding gift lines, ec_codart 'M' and 'D' and kit flags 'S' and 'A'.
            ' Quantities are summed per article, warehouses, commessa and phase.
            If Not oArt.NTSGroupBy(dttEc, dttArt, "min(ec_tipork) as ec_tipork, ec_codart, " & _
                                                  "ec_magaz, ec_magaz2, ec_commeca, ec_fase, " & _
                                                  " Sum(ec_quant) as Quant, xxo_esist, xxo_esist2 " & bChiarimento, _
                                                  "ec_codart <> 'M' AND ec_codart <> 'D' AND ec_flkit <> 'S' AND ec_flkit <> 'A' AND " & _
                                                  "xxo_esist < 0 AND xxo_gift = 'N'", _
                                                  "ec_codart, ec_magaz, ec_magaz2, ec_commeca, ec_fase, xxo_esist, xxo_esist2" & bChiarimento) Then
                CheckEsistFinale = False
                Exit Function
            End If

            ' Second grouping: the same filter, applied to the secondary warehouse. Only lines
            ' with ec_magaz2 > 0 and a negative xxo_esist2 are kept.
            If Not oArt.NTSGroupBy(dttEc, dttGiacenza, "min(ec_tipork) as ec_tipork, ec_codart, ec_magaz2, ec_commeca, " & _
                                                       " ec_fase, Sum(ec_quant) as Quant, xxo_esist, xxo_esist2" & bChiarimento, _
                                                       "ec_codart <> 'M' AND ec_codart <> 'D' AND ec_flkit <> 'S' AND ec_flkit <> 'A' and ec_magaz2 > 0 AND " & _
                                                       "xxo_esist2 < 0  AND xxo_gift = 'N'", _
                                                       "ec_codart, ec_magaz2, ec_commeca, ec_fase, xxo_esist, xxo_esist2" & bChiarimento) Then
                CheckEsistFinale = False
                Exit Function
            End If

            ' Both groupings are merged into dttArt so that one loop handles both warehouses. The
            ' rows imported from dttGiacenza carry no ec_magaz value.
            For i = 0 To dttGiacenza.Rows.Count - 1
                dttArt.ImportRow(dttGiacenza.Rows(i))
            Next i

            dttArt.AcceptChanges()

            ' If a check fails in mode B, on a Cancel or on an empty password, the loop stops at
            ' the first failing article. In mode A, answering No returns True at once and skips
            ' the remaining articles.
            For Each xdr In dttArt.Rows


                MagazSec = False
                MagazStep = CLN__STD.NTSCInt(xdr.Item("ec_magaz"))

                ' A negative xxo_esist2 means the row moves stock on the secondary warehouse, so
                ' ec_magaz2 is checked and MagazSec selects the "2" column names further down.
                If CLN__STD.NTSCInt(xdr.Item("xxo_esist2")) < 0 Then
                    MagazStep = CLN__STD.NTSCInt(xdr.Item("ec_magaz2"))
                    MagazSec = True
                End If

                If strTestEsistArtTc = "T" AndAlso CLN__STD.NTSCStr(xdr.Item("ec_tctaglia")).Trim <> "" Then
                    ' dttGiacenza is passed to the data layer here. Afterwards the code reads
                    ' ar_stainv, ar_gescomm and the ap_ stock columns from its first row, so its
                    ' grouped rows are no longer used.
                    If Not oCldGsre.ChekEsistenzaFinaleTC(strDittaCorrente, xdr.Item("ec_codart").ToString, CLN__STD.NTSCInt(xdr.Item("ec_fase")), CLN__STD.NTSCStr(xdr.Item("ec_tctaglia")), MagazStep, dttGiacenza) Then
                        CheckEsistFinale = False
                        Exit Function
                    End If
                Else
                    If Not oCldGsre.ChekEsistenzaFinale(strDittaCorrente, xdr.Item("ec_codart").ToString, CLN__STD.NTSCInt(xdr.Item("ec_fase")), MagazStep, dttGiacenza) Then
                        CheckEsistFinale = False
                        Exit Function
                    End If
                End If


                ' When the data layer returns no stock row, or the article is not flagged
                ' ar_stainv = "S", the article is skipped without any check.
                If dttGiacenza.Rows.Count > 0 Then

                    If dttGiacenza.Rows(0)("ar_stainv").ToString = "S" Then
                        esistNo = CLN__STD.NTSCDec(dttGiacenza.Rows(0)("ap_esist"))
                        prenotNo = CLN__STD.NTSCDec(dttGiacenza.Rows(0)("ap_prenot"))
                        impegNo = CLN__STD.NTSCDec(dttGiacenza.Rows(0)("ap_impeg"))
                        ordinNo = CLN__STD.NTSCDec(dttGiacenza.Rows(0)("ap_ordin"))

                        ' For articles managed per commessa, with a commessa on the line and
                        ' bTestEsistPerComm set, the stock is taken per commessa instead. ordinNo,
                        ' impegNo and prenotNo are passed along with it to the call.
                        If dttGiacenza.Rows(0)("ar_gescomm").ToString = "S" And CLN__STD.NTSCInt(xdr.Item("ec_commeca")) > 0 And bTestEsistPerComm Then
                            If strTestEsistArtTc = "T" AndAlso CLN__STD.NTSCStr(xdr.Item("ec_tctaglia")).Trim <> "" Then
                                esistNo = oCleComm.TrovaEsistDaXproTC(strDittaCorrente, xdr.Item("ec_codart").ToString, MagazStep, CLN__STD.NTSCStr(xdr.Item("ec_tctaglia")), CLN__STD.NTSCInt(xdr.Item("ec_commeca")), 0, CLN__STD.NTSCInt(xdr.Item("ec_fase")), "", ordinNo, impegNo, prenotNo)
                            Else
                                esistNo = oCleComm.TrovaEsistDaXpro(strDittaCorrente, xdr.Item("ec_codart").ToString, MagazStep, CLN__STD.NTSCInt(xdr.Item("ec_commeca")), 0, CLN__STD.NTSCInt(xdr.Item("ec_fase")), "", ordinNo, impegNo, prenotNo)
                            End If
                        End If


                        ' Chooses what counts as available. Example: esist 10, impeg 4, ordin 2 in
                        ' mode "I" gives 10 - 4 + 2 = 8; in mode "D", with prenot 3, it gives 7.
                        Select Case strTestEsistCome
                            Case "D"
                                ' No/disponibile
                                esistNo = esistNo - prenotNo
                            Case "I"
                                ' No-impegnato+ordinato/esistenza
                                esistNo = esistNo - impegNo + ordinNo
                            Case Else
                                ' No/esistenza
                        End Select

                        TotEsistFinale = 0

                        ' sTctaglia keeps its last value between articles, but it is only ever set
                        ' when the size mode is "T".
                        If strTestEsistArtTc = "T" Then
                            sTctaglia = " AND ec_tctaglia = " & CLN__STD.CStrSQL(xdr.Item("ec_tctaglia"))
                        End If

                        ' Collects every grouped row for the same article, phase and warehouse,
                        ' and also the same commessa and size when those apply. The warehouse
                        ' column is ec_magaz or ec_magaz2 according to MagazSec.
                        xdrSel = dttArt.Select("ec_codart = " & CLN__STD.CStrSQL(xdr.Item("ec_codart")) & " AND " & _
                                                                "ec_fase = " & xdr.Item("ec_fase").ToString & " AND " & _
                                                                "ec_magaz" & CLN__STD.NTSCStr(IIf(MagazSec = True, "2", "")) & " = " & MagazStep.ToString & _
                                                                IIf(dttGiacenza.Rows(0)("ar_gescomm").ToString = "S" And CLN__STD.NTSCInt(xdr.Item("ec_commeca")) > 0 And bTestEsistPerComm, _
                                                                         " AND ec_commeca = " & xdr.Item("ec_commeca").ToString, "").ToString _
                                                                     & sTctaglia)

                        For i = 0 To xdrSel.Length - 1
                            ' xxo_esist(2) is the movement sign, so a quantity of 5 with sign -1
                            ' adds -5 to TotEsistFinale.
                            TotEsistFinale = TotEsistFinale + CLN__STD.NTSCDec(xdrSel(i)("Quant")) * CLN__STD.NTSCInt(xdrSel(i)("xxo_esist" & CLN__STD.NTSCStr(IIf(MagazSec = True, "2", ""))))
                        Next i

                        ' Example: esistNo 3 and TotEsistFinale -5 give -2 < 0, so the warning is
                        ' raised. It shows a required quantity of 5 and an existing quantity of 3.
                        If CLN__STD.ArrDbl(esistNo, 3) + CLN__STD.ArrDbl(TotEsistFinale, 3) < 0 Then
                            ' Finds the document lines for this article on either warehouse field,
                            ' excluding returns (xxo_reso R or D), sorted by ec_riga. The first
                            ' match provides the row number quoted in the message.
                            xdrSel = dttEc.Select("ec_codart = " & CLN__STD.CStrSQL(xdr.Item("ec_codart")) & " AND " & _
                                          "ec_fase = " & xdr.Item("ec_fase").ToString & " AND " & _
                                          "(ec_magaz = " & MagazStep & " OR ec_magaz2 = " & MagazStep & ")  AND " & _
                                          "(xxo_reso IS NULL OR (xxo_reso <> 'R' AND xxo_reso <> 'D')) " & _
                                          IIf(dttGiacenza.Rows(0)("ar_gescomm").ToString = "S" And CLN__STD.NTSCInt(xdr.Item("ec_commeca")) > 0 And bTestEsistPerComm, _
                                                       " AND ec_commeca = " & xdr.Item("ec_commeca").ToString, "").ToString, "ec_riga")

                            ' The commessa text is added to the message only when the per-commessa
                            ' condition holds.
                            cErr = oApp.Tr(Me, 128669099165000000, " (Commessa |" & xdr.Item("ec_commeca").ToString & "|)")
                            rc = oApp.Tr(Me, 128669100162031250, " del documento")
                            msg = oApp.Tr(Me, 128669096610781250, "Attenzione! L'esistenza/disponibilità dell'articolo '|" & xdr.Item("ec_codart").ToString & "|' " & _
                                                "sul magazzino |" & MagazStep & "| associato alla riga |" & xdrSel(0).Item("ec_riga").ToString & _
                                                IIf(dttGiacenza.Rows(0)("ar_gescomm").ToString = "S" And CLN__STD.NTSCInt(xdr.Item("ec_commeca")) > 0 And bTestEsistPerComm, _
                                                       cErr, "").ToString & rc & _
                                                "|, sta diventando negativa " & _
                                                "(quantità occorrente |" & (CLN__STD.ArrDbl(TotEsistFinale, 3) * -1).ToString(oApp.FormatQta) _
                                                & "|, quantità esistente |" & CLN__STD.ArrDbl(esistNo, 3).ToString(oApp.FormatQta) & "|).")

                            Select Case strTestEsist.ToUpper
                                Case "A"
                                    ' In mode A, No returns True and ends the whole check, and
                                    ' Cancel returns False. Any other answer carries on with the
                                    ' next article.
                                    myEvent = New NTSEventArgs("MSG_YESNOCANC", msg & vbCrLf & vbCrLf & oApp.Tr(Me, 128669105652031250, "Continuare il controllo?"))
                                    ThrowRemoteEvent(myEvent)
                                    rc = myEvent.RetValue
                                    If rc = "NO" Then
                                        'FIN DOC ritorno vero perchè deve ripartire il salvataggio
                                        CheckEsistFinale = True
                                        Exit Function
                                    ElseIf rc = "CANCEL" Then
                                        CheckEsistFinale = False
                                        Exit Function
                                    End If
                                Case "P"
                                    ' The prompt repeats until the reply matches the EsistPWD
                                    ' setting, compared case-insensitively. An empty reply aborts
                                    ' the save.
                                    Do
                                        myEvent = New NTSEventArgs("INPUTPWD", msg & oApp.Tr(Me, 128669104125000000, "Inserire la Password per continuare:"))
                                        ThrowRemoteEvent(myEvent)
                                        If myEvent.RetValue <> "" Then
                                            If UCase(myEvent.RetValue) = UCase(oCldGsre.GetSettingBus("Bsregsre", "Opzioni", ".", "EsistPWD", "NTS", " ", "NTS")) Then Exit Do
                                        Else
                                            CheckEsistFinale = False
                                            Exit Function
                                        End If
                                    Loop

                                Case "B"
                                    ' In mode B the message is only informative, and the save is
                                    ' always refused.
                                    ThrowRemoteEvent(New NTSEventArgs("", msg & oApp.Tr(Me, 128669102834531250, vbCrLf & _
                                                                            " Impossibile continuare.")))
                                    CheckEsistFinale = False
                                    Exit Function
                                Case Else
                                    ' senza messaggio
                            End Select
                        End If
                    End If
                End If

            Next xdr

            CheckEsistFinale = True
            Exit Function

        Catch ex As Exception
            ' Either throws an NTSException or reports the error as a remote event, depending on
            ' GestErrorCallThrow. In the second case the function returns False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' The work tables are emptied whichever way the function exits.
            dttGiacenza.Clear()
            dttArt.Clear()
        End Try

    End Function
    ''' <summary>
    ''' Tells whether the document's customer has an advance, based on the account, et_scorpo and
    ''' commessa of the first header row, so dttEt must hold a row.
    ''' </summary>
    Public Overridable Function EsisteAcconto() As Boolean
        Try
            ' For the generic customer (lClienteGenerico) the answer is always False, and no query
            ' is made.
            If CLN__STD.NTSCInt(dttEt.Rows(0).Item("et_conto")) = lClienteGenerico Then
                EsisteAcconto = False
            Else
                EsisteAcconto = oCldGsre.EsisteAcconto(strDittaCorrente, _
                CLN__STD.NTSCInt(dttEt.Rows(0).Item("et_conto")), _
                CLN__STD.NTSCStr(dttEt.Rows(0).Item("et_scorpo")), _
                CLN__STD.NTSCInt(dttEt.Rows(0).Item("et_commeca")))
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reads the current number for a document type, series and year, after mapping the type to its
    ''' numbering counter. The parameter strTipo hides the class field of the same name inside this
    ''' method.
    ''' </summary>
    Public Overridable Function LegNuma(ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer) As Integer
        Try
            Dim strtemp As String
            strtemp = strTipo
            Select Case strTipo
                Case "A", "D", "E", "N", "£"
                    strtemp = "A"
                Case "B"
                    strtemp = "B"
                Case "C"
                    strtemp = "C"
                Case "M"
                    strtemp = "M"
                Case "Z"
                    strtemp = "Z"
                Case "L", "K", "J", "("
                    strtemp = "L"
                Case "W"
                    strtemp = "W"
                Case "T"
                    strtemp = "T"
                Case "U"
                    strtemp = "U"
                Case "F", "I"
                    strtemp = "F"
                Case "S"
                    strtemp = "S"
                Case "V"
                    strtemp = "VV"
            End Select

            LegNuma = oCldGsre.LegNuma(strDittaCorrente, strtemp, strSerie, nAnno, True)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Updates the counter for the given type, series and year to lNum. The data layer can fill
    ''' strOut through the ByRef argument.
    ''' </summary>
    Public Overridable Function AggNuma(ByVal strTipoRk As String, ByVal strSerie As String, ByVal lAnno As Integer, ByVal lNum As Integer, ByRef strOut As String) As Integer
        Dim strTemp As String = ""
        Try
            strTemp = strTipoRk
            ' This mapping must stay identical to the one in LegNuma; otherwise a number read from
            ' one counter would be saved to another.
            Select Case strTemp
                Case "A", "D", "E", "N", "£"
                    strTemp = "A"
                Case "B"
                    strTemp = "B"
                Case "C"
                    strTemp = "C"
                Case "M"
                    strTemp = "M"
                Case "Z"
                    strTemp = "Z"
                Case "L", "K", "J", "("
                    strTemp = "L"
                Case "W"
                    strTemp = "W"
                Case "T"
                    strTemp = "T"
                Case "U"
                    strTemp = "U"
                Case "F", "I"
                    strTemp = "F"
                Case "S"
                    strTemp = "S"
                Case "V"
                    strTemp = "VV"
            End Select

            AggNuma = oCldGsre.AggNuma(strDittaCorrente, strTemp, strSerie, lAnno, lNum, True, True, strOut, Nothing)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Fills the ByRef quantities for an article on a warehouse, phase and commessa. strGescomm
    ''' defaults to "?" and is passed on to the lookup unchanged.
    ''' </summary>
    Public Overridable Sub Leggidisponibilita(ByVal strCodart As String, _
                                              ByVal nMagaz As Integer, _
                                              ByVal nFase As Integer, _
                                              ByVal lCommeca As Integer, _
                                              ByRef dDisponibilita As Decimal, _
                                              ByRef dDisponibilitaNetta As Decimal, _
                                              ByRef dUltCost As Decimal, _
                                              ByRef dOrdinato As Decimal, _
                                              ByRef dImpegnato As Decimal, _
                                              ByRef dPrenotato As Decimal, _
                                              ByRef dEsistenza As Decimal, _
                                              Optional ByVal strGescomm As String = "?")
        Try
            ' When bVisProgr is off the method returns at once, and the ByRef arguments keep
            ' whatever values the caller passed in.
            If Not bVisProgr Then Exit Sub
            oCleComm.LeggiDisponibilita(strDittaCorrente, strCodart, nMagaz, nFase, lCommeca, dDisponibilita, _
                                                          dDisponibilitaNetta, dUltCost, False, "N", "A", _
                                                          dOrdinato, dImpegnato, dPrenotato, strGescomm)



            ' Works the stock back out of availability. Example: availability 8, ordered 2 and
            ' committed 4 give 8 - 2 + 4 = 10.
            dEsistenza = dDisponibilita - dOrdinato + dImpegnato



            Exit Sub
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub


End Class
