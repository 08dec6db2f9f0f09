' Builds text commands for a cash register and hands them over as files in a shared directory.
' Several Subs write command lines (COST, OPFS, DATE, PRNT, EXTL, BARC) to a StreamWriter supplied
' by the caller. They read the current document header from the first row of dttEt and the
' register settings from the first row of dttRegistratore, so both tables must already be filled.
' DisplayECR and ApriCassetto instead build a string and pass it to InviaFileARegistratore, which
' writes the command file and then creates a second file in the same directory. Each member routes
' exceptions through GestErrorCallThrow, which either rethrows them as NTSException or raises a
' remote event.
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_CONS
Imports System.Math
Imports System.Data.SqlClient
Partial Public Class CLEREGSRE
    Inherits CLERECORE

    ''' <summary>
    ''' Writes one COST line for each row of dttPromoDiPiede, followed by the row's description. The
    ''' amount is the VAT-inclusive price reduced by the header's et_scopag percentage, expressed in
    ''' hundredths and made positive with Abs. Example: ec_preziva 10.00 with et_scopag 5 gives 10 ×
    ''' 0.95 × 100 = 950, so the line starts "COST,V950,:".
    ''' </summary>
    Public Overridable Sub GeneraFileSarema_AggiungiPromozioniDiPiede(ByVal w1 As System.IO.StreamWriter, ByVal dttPromoDiPiede As DataTable, ByVal nMaxCharDesArt As Integer)
        Try
            Dim Str As String
            Dim StrDes As String
            Dim sR As DataRow

            For Each sR In dttPromoDiPiede.Rows
                Str = "COST,V" & System.Math.Abs(ArrDbl(NTSCDec(sR!ec_preziva) * ((100 - NTSCDec(dttEt.Rows(0)("et_scopag"))) / 100) * 100, 0)) & ",:"
                StrDes = "  " & NTSCStr(sR!ec_descr)
                ' Apostrophes, commas, double quotes and colons become spaces because commas and
                ' colons act as field markers in these command lines; the euro sign becomes "e".
                StrDes = StrDes.Replace("'", " ").Replace(",", " ").Replace(Chr(34), " ").Replace(":", " ").Replace("€", "e")
                ' PadRight followed by Substring makes the description exactly nMaxCharDesArt
                ' characters, either space-filled or truncated, and the two leading spaces count
                ' toward that width.
                Str = Str & StrDes.PadRight(nMaxCharDesArt).Substring(0, nMaxCharDesArt) & ";"
                w1.WriteLine(Str)
            Next
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub


    ''' <summary>
    ''' The Try body is empty, so this base implementation writes nothing to w1.
    ''' </summary>
    Public Overridable Sub GeneraFileSarema_ComandoCLER(ByVal w1 As System.IO.StreamWriter)
        Try
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Writes a COST line only when dAbbuo is positive, and this line has no text segment; zero or
    ''' negative values write nothing. Example: 1.25 gives "COST,V125;".
    ''' </summary>
    Public Overridable Sub GeneraFileSarema_ScriviAbbuono(ByVal w1 As System.IO.StreamWriter, ByVal dAbbuo As Decimal)
        Try
            If dAbbuo > 0 Then
                w1.WriteLine("COST,V" & System.Math.Abs(ArrDbl(dAbbuo * 100, 0)).ToString("0") & ";")
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Reads the customer record for et_conto from ANAGRA into dttTmp through oCldGsre.ValCodiceDb.
    ''' It then writes one OPFS line with name, address, city, tax identifier, amount due and
    ''' document number, followed by a DATE line. If no record is found, Rows(0) throws and the
    ''' exception handler takes over.
    ''' </summary>
    Public Overridable Sub GeneraFileSarema_InizializzaFattura(ByVal w1 As System.IO.StreamWriter)
        Dim dttTmp As New DataTable
        Try
            oCldGsre.ValCodiceDb(NTSCStr(dttEt.Rows(0)!et_conto), strDittaCorrente, "ANAGRA", "N", "", dttTmp, "", "", "")
            With dttTmp.Rows(0)
                w1.Write("OPFS,:")
                ' Commas are removed from each text field because commas separate the fields of
                ' the OPFS line.
                w1.Write(NTSCStr(.Item("an_descr1")).Replace(",", ""))
                w1.Write(",<")
                w1.Write(NTSCStr(.Item("an_indir")).Replace(",", ""))
                w1.Write(",=")
                w1.Write(NTSCStr(.Item("an_citta")).Replace(",", ""))
                w1.Write(",>")
                ' A blank or whitespace-only an_pariva falls back to an_codfis.
                If NTSCStr(.Item("an_pariva")).Trim = "" Then
                    w1.Write(NTSCStr(.Item("an_codfis")))
                Else
                    w1.Write(NTSCStr(.Item("an_pariva")))
                End If
                ' The amount due is written in hundredths without Abs, so a negative amount keeps
                ' its sign. Example: 12.34 gives ",V1234".
                w1.Write(",V" & (NTSCDec(dttEt.Rows(0)!xx_dapagare) * 100).ToString("0"))
                w1.Write(",N" & NTSCInt(dttEt.Rows(0)!et_numcom))
                ' The OPFS line is assembled with Write calls, so the line break has to be added
                ' explicitly here.
                w1.Write(vbCrLf)
                ' Slashes and backslashes in the short date become "-", and dots in the short time
                ' become ":", so the output does not depend on which of these separators the
                ' current culture uses.
                w1.WriteLine("DATE,:" & Now.ToShortDateString.Replace("\", "-").Replace("/", "-") & " " & Now.ToShortTimeString.Replace(".", ":"))

            End With
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' tb_cfgstr4 selects the output. "T" writes two text lines, while "B" and "X" write one
    ''' barcode line that differs only in H0 versus H2; any other value writes nothing. lOperazione
    ''' 2 suppresses the text lines and lOperazione 1 suppresses the barcodes.
    ''' </summary>
    Public Overridable Sub GeneraFileSarema_AggiungiRiferimentiDoc(ByVal w1 As System.IO.StreamWriter, ByVal bNoFiscale As Boolean, ByVal lOperazione As Integer)
        Dim nMaxCharDesArt As Integer
        Try
            nMaxCharDesArt = NTSCInt(dttRegistratore.Rows(0)!tb_samaxdesart)
            With dttEt.Rows(0)
                Select Case NTSCStr(dttRegistratore.Rows(0)!tb_cfgstr4)
                    Case "T"
                        If lOperazione = 2 Then Exit Sub
                        With dttEt.Rows(0)
                            ' When bNoFiscale is True the lines are PRNT; otherwise they are EXTL
                            ' numbered N1 and N2. The first line carries the document type text
                            ' from TrascodificaDocumento, cut or padded to nMaxCharDesArt.
                            If bNoFiscale = True Then
                                w1.WriteLine("PRNT,:" & TrascodificaDocumento(NTSCStr(.Item("et_tipork"))).PadRight(nMaxCharDesArt).Substring(0, nMaxCharDesArt) & ";")
                                ' Subtraction binds tighter than "&", so the year offset is
                                ' computed first and then series and number are appended without
                                ' padding. Example: offset 5, series "A" and number 15 give
                                ' "5A15".
                                w1.WriteLine("PRNT,:" & NTSCInt(.Item("et_anno")) - 2000 & NTSCStr(.Item("et_serie")) & NTSCInt(.Item("et_numcom")) & ";")
                            Else
                                w1.WriteLine("EXTL,N1,:" & TrascodificaDocumento(NTSCStr(.Item("et_tipork"))).PadRight(nMaxCharDesArt).Substring(0, nMaxCharDesArt) & ";")
                                w1.WriteLine("EXTL,N2,:" & NTSCInt(.Item("et_anno")) - 2000 & NTSCStr(.Item("et_serie")) & NTSCInt(.Item("et_numcom")) & ";")
                            End If
                        End With
                    Case "B"
                        If lOperazione = 1 Then Exit Sub
                        ' The barcode text is et_tipork, the year offset, the series padded to 3
                        ' characters and the number zero-padded to 9 digits. Example: "C", offset
                        ' 5, "A" and 15 give "C5A  000000015".
                        w1.WriteLine("BARC,T3,H0,:" & NTSCStr(.Item("et_tipork")) & NTSCInt(.Item("et_anno")) - 2000 & NTSCStr(.Item("et_serie")).PadRight(3) & NTSCInt(.Item("et_numcom")).ToString("000000000") & ";")

                    Case "X"
                        If lOperazione = 1 Then Exit Sub
                        w1.WriteLine("BARC,T3,H2,:" & NTSCStr(.Item("et_tipork")) & NTSCInt(.Item("et_anno")) - 2000 & NTSCStr(.Item("et_serie")).PadRight(3) & NTSCInt(.Item("et_numcom")).ToString("000000000") & ";")
                    Case Else

                End Select
            End With

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Maps an et_tipork code to a translated description through oApp.Tr using fixed message ids.
    ''' </summary>
    Public Overridable Function TrascodificaDocumento(ByVal strTipoRk As String) As String
        Try
            Select Case strTipoRk
                Case "A" : Return oApp.Tr(Me, 130353709049508530, "Fattura immediata emessa")
                Case "B" : Return oApp.Tr(Me, 130353709318392290, "DDT emesso")
                Case "C" : Return oApp.Tr(Me, 130353709364267896, "Corrispettivo")
                Case "F" : Return oApp.Tr(Me, 130353709336869002, "Ricevuta fiscale emessa")
                Case "N" : Return oApp.Tr(Me, 130353709382106951, "Nota di accredito emessa")
                Case "Q" : Return oApp.Tr(Me, 130353709428775984, "Preventivo")
                Case "R" : Return oApp.Tr(Me, 130353709404559177, "Impegno cliente")
                Case "S" : Return oApp.Tr(Me, 130353709463345313, "Fattura ricevuta fiscale emessa")
                Case "Z" : Return oApp.Tr(Me, 130353709447577402, "Bolla di movimentazione interna")
            End Select
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
        ' Reached for codes not listed above and after a handled exception; callers pad the empty
        ' result to blanks.
        Return ""
    End Function

    ''' <summary>
    ''' Shows the row's amount on the register display according to tb_cfgstr1. It returns True
    ''' without sending anything when no register row exists, when the value is "N", or when the
    ''' value is not "1", "2" or "U". The amount comes from ec_valore when et_scorpo is "N" and from
    ''' xxo_valoreiva otherwise.
    ''' </summary>
    Public Overridable Function DisplayECR(ByVal dtrEc As DataRow) As Boolean
        Dim Str As String = ""
        Dim strImporto As String
        Dim nTmp As Integer
        Dim dQta As Decimal
        Dim nI As Integer
        Dim dCurrVal As Decimal
        Dim strDesArt As String
        Dim nCfgnum1 As Integer
        Try
            GetRegistratoreCassa()
            If dttRegistratore.Rows.Count = 0 Then Return True
            If NTSCStr(dttRegistratore.Rows(0)!tb_cfgstr1) = "N" Then Return True

            If NTSCStr(dttEt.Rows(0)!et_scorpo) = "N" Then
                dCurrVal = NTSCDec(dtrEc!ec_valore)
                ' Commas are replaced with dots so the decimal separator is a dot whatever the
                ' culture.
                strImporto = dCurrVal.ToString("0.00").Replace(",", ".")
            Else
                dCurrVal = NTSCDec(dtrEc!xxo_valoreiva)
                strImporto = dCurrVal.ToString("0.00").Replace(",", ".")
            End If

            strDesArt = NTSCStr(dttRegistratore.Rows(0).Item("tb_cfgstr1"))

            Select Case strDesArt
                Case "1"
                    nCfgnum1 = NTSCInt(dttRegistratore.Rows(0).Item("tb_cfgnum1"))
                    ' nTmp is the room left for the description on a line tb_cfgnum1 characters
                    ' wide; the description takes nTmp − 1 characters plus a space. Example: width
                    ' 20 and amount "12.50" give 14 characters, a space and the amount. When the
                    ' amount fills the width, it is shown alone.
                    nTmp = nCfgnum1 - strImporto.Length
                    If nTmp > 0 Then
                        strImporto = NTSCStr(dtrEc!ec_descr).PadRight(nTmp, " "c).Substring(0, nTmp - 1) & " " & strImporto
                    End If
                    ' The same text goes to both C1 and C2.
                    Str = "DISP,N1,C1,:" & strImporto & vbCrLf
                    Str = Str & "DISP,N1,C2,:" & strImporto & vbCrLf
                Case "2"
                    nCfgnum1 = NTSCInt(dttRegistratore.Rows(0).Item("tb_cfgnum1"))
                    nTmp = nCfgnum1 - strImporto.Length
                    If nTmp > 0 Then
                        strImporto = NTSCStr(dtrEc!ec_descr).PadRight(nTmp, " "c).Substring(0, nTmp - 1) & " " & strImporto
                    End If
                    Str = "DISP,N1,C1,:" & strImporto & vbCrLf
                    Str = Str & "DISP,N1,C2,:" & strImporto & vbCrLf


                    ' The second display line shows the total due, preceded by "PZ" and the sum of
                    ' positive ec_quant values across dttEc, padded to fill the width. Negative
                    ' quantities are left out of the sum.
                    dCurrVal = NTSCDec(dttEt.Rows(0).Item("xx_dapagare"))
                    strImporto = dCurrVal.ToString("0.00").Replace(",", ".")

                    nTmp = nCfgnum1 - strImporto.Length
                    If nTmp > 0 Then
                        dQta = 0
                        For nI = 0 To dttEc.Rows.Count - 1
                            If NTSCDec(dttEc.Rows(nI).Item("ec_quant")) > 0 Then
                                dQta = dQta + NTSCDec(dttEc.Rows(nI).Item("ec_quant"))
                            End If

                        Next
                        ' Example: width 20, total "30.00" and quantities 2, 1 and −1 give "PZ 3"
                        ' padded to 15 characters, followed by "30.00".
                        strImporto = ("PZ " & dQta.ToString("0")).PadRight(nTmp, " "c).Substring(0, nTmp) & strImporto

                    End If
                    Str = Str & "DISP,N2,C1,:" & strImporto & vbCrLf
                    Str = Str & "DISP,N2,C2,:" & strImporto & vbCrLf
                Case "U"
                    ' Mode "U" gives half of tb_cfgnum1 to each part and joins them on the single
                    ' line N1. Example: width 20 gives 10 characters for the row part and 10 for
                    ' the total part.
                    nCfgnum1 = NTSCInt(NTSCInt(dttRegistratore.Rows(0).Item("tb_cfgnum1")) / 2)
                    nTmp = nCfgnum1 - strImporto.Length
                    If nTmp > 0 Then
                        strImporto = NTSCStr(dtrEc!ec_descr).PadRight(nTmp, " "c).Substring(0, nTmp - 1) & " " & strImporto
                    End If
                    dCurrVal = NTSCDec(dttEt.Rows(0).Item("xx_dapagare"))
                    ' strDesArt is reused here to hold the formatted total.
                    strDesArt = dCurrVal.ToString("0.00").Replace(",", ".")

                    nTmp = nCfgnum1 - strDesArt.Length
                    If nTmp > 0 Then
                        dQta = 0
                        For nI = 0 To dttEc.Rows.Count - 1
                            If NTSCDec(dttEc.Rows(nI).Item("ec_quant")) > 0 Then
                                dQta = dQta + NTSCDec(dttEc.Rows(nI).Item("ec_quant"))
                            End If
                        Next
                        strDesArt = ("PZ " & dQta.ToString("0")).PadRight(nTmp, " "c).Substring(0, nTmp) & strDesArt
                    End If
                    strImporto &= strDesArt

                    Str = "DISP,N1,C1,:" & strImporto & vbCrLf
                    Str = Str & "DISP,N1,C2,:" & strImporto & vbCrLf
                Case Else
                    Return True
            End Select

            Return InviaFileARegistratore(Str)

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' When tm_numsco in dttEtc is already positive, returns True without changes; otherwise it
    ''' calls AggiornaNumSco with 0 for the header row.
    ''' </summary>
    Public Overridable Function ScontrinoStampatoAMano() As Boolean
        Try
            If NTSCInt(dttEtc.Rows(0)!tm_numsco) > 0 Then Return True
            oCldGsre.AggiornaNumSco(strDittaCorrente, dttEt.Rows(0), 0)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Sends the single command "OPEN,N1;" through the same file handover.
    ''' </summary>
    Public Overridable Function ApriCassetto() As Boolean
        Try
            Return InviaFileARegistratore("OPEN,N1;")
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Waits for the tb_safilesema file in tb_dirfile to disappear, polling 41 times with 5 ms
    ''' sleeps. If the file is still there afterwards, it returns True and writes nothing. Otherwise
    ''' it writes the commands to tb_sanomefile and creates tb_safilesema, either by copying
    ''' SR_STARX.001 from the same directory or by writing the text of tb_cfgstr3.
    ''' </summary>
    Public Overridable Function InviaFileARegistratore(ByVal strContenutoFile As String) As Boolean
        Dim strFilePerRegistratore As String
        Dim strNomeFile As String
        Dim w1 As System.IO.StreamWriter
        Try
            strFilePerRegistratore = NTSCStr(dttRegistratore.Rows(0).Item("tb_dirfile")) & "\" & NTSCStr(dttRegistratore.Rows(0).Item("tb_safilesema"))
            strNomeFile = NTSCStr(dttRegistratore.Rows(0).Item("tb_dirfile")) & "\" & NTSCStr(dttRegistratore.Rows(0).Item("tb_sanomefile"))
            ' This inner Try discards any file error, so the method still reaches Return True
            ' after a failed write or copy.
            Try

                For nI As Integer = 0 To 40
                    If System.IO.File.Exists(strFilePerRegistratore) = False Then Exit For
                    Threading.Thread.Sleep(5)
                Next

                If System.IO.File.Exists(strFilePerRegistratore) = True Then
                    Return True
                End If
                ' Opening with False overwrites any earlier command file.
                w1 = New System.IO.StreamWriter(strNomeFile, False)
                w1.Write(strContenutoFile)
                w1.Flush()
                w1.Close()
                ' The command file is fully written and closed before tb_safilesema is created.
                ' File.Copy would throw if the destination existed, but the check above has
                ' already returned in that case.
                If NTSCStr(dttRegistratore.Rows(0).Item("tb_cfgstr3")).Trim = "" Then
                    System.IO.File.Copy(NTSCStr(dttRegistratore.Rows(0).Item("tb_dirfile")) & "\SR_STARX.001", strFilePerRegistratore)
                Else
                    ' Opening in append mode creates the file, because the check above found it
                    ' absent.
                    Dim w3k As New System.IO.StreamWriter(strFilePerRegistratore, True)
                    w3k.Write(NTSCStr(dttRegistratore.Rows(0).Item("tb_cfgstr3")))
                    w3k.Flush()
                    w3k.Close()
                End If

            Catch ex As Exception
            End Try

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

End Class
