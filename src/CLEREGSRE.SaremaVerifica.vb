' Checks cash-register receipt lines before they go into the Sarema command file, writes a
' non-fiscal receipt to that file, and afterwards confirms printing from the files left beside it
' by the register software. The line tests and the single-discount check return False to stop the
' caller. Every discarded line is reported through AvvisaRigaScartata, which either asks the user
' or only warns, depending on bAskCancelSarema. VerificaScontrinoStampato polls for an
' end-of-receipt file and reports any error file. It then stores the register's date, time and
' number from the output file or, without that file, takes the next "GV" progressive for the
' register code. Errors go through GestError and are either thrown or raised as an event, as
' GestErrorCallThrow decides.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Data.Common
Imports SytaVan.CLN__STD
Imports System.IO


Partial Public Class CLEREGSRE
    Inherits CLERECORE
#Region "Dichiarazione variabili"
#End Region

    ''' <summary>
    ''' Returns False only when confirmation is enabled and the answer is not "YES". In warning-only
    ''' mode the message is shown and True lets printing continue. After an exception handled
    ''' without rethrowing, the function falls through and returns False.
    ''' </summary>
    Public Overridable Function AvvisaRigaScartata(ByVal strMsg As String) As Boolean
        Try
            If Me.bAskCancelSarema = True Then
                Dim evnt As New NTSEventArgs("MSG_YESNO", strMsg & vbCrLf & oApp.Tr(Me, 130020276406484604, "Proseguire ugualmente con la stampa dello scontrino?"))
                ThrowRemoteEvent(evnt)
                If evnt.RetValue <> "YES" Then
                    Return False
                End If
            Else
                ThrowRemoteEvent(New NTSEventArgs("", strMsg))
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Allows at most one nonzero discount across calls that share dScontTot. With dScontTot at 0,
    ''' a discount of 5 is stored and True is returned; a later call with 3 finds both values
    ''' nonzero and returns False. A zero discount never changes dScontTot and returns True.
    ''' </summary>
    Public Overridable Function GeneraFileSarema_CreaFile_VerificaScontroSingolo(ByVal dSconto As Decimal, _
                                                                                 ByRef dScontTot As Decimal) As Boolean
        Try
            If dSconto <> 0 AndAlso dScontTot <> 0 Then
                Return False
            End If
            If (dSconto <> 0) Then
                dScontTot = dSconto
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' True means the caller should go on with the receipt, not that the line passed. A discarded
    ''' line also returns True when the user agrees to continue, with dQuant -1 so that it is left out.
    ''' </summary>
    Public Overridable Function GeneraFileSarema_CreaFile_TestPreliminari(ByVal bEsponiValoreNetto As Boolean, _
                                                                          ByRef dtrT As DataRow, _
                                                                          ByRef dQuant As Decimal) As Boolean
        Try
            ' Negative prices are rejected only when REPRATRESI has no rows, and only for rows
            ' with ec_acnum 0 and xxo_gift "N". Multiplying by 100 does not change the sign test.
            ' Because the operators are plain And, all three row fields are read whenever the
            ' table is empty.
            If Me.dsShared.Tables("REPRATRESI").Rows.Count = 0 _
                AndAlso (NTSCDec(dtrT("ec_preziva")) * 100 < 0 _
                And NTSCInt(dtrT("ec_acnum")) = 0 _
                And NTSCStr(dtrT("xxo_gift")) = "N") Then
                ' -1 marks the line as excluded; the return value then says only whether to go on
                ' with the receipt.
                dQuant = -1
                Return AvvisaRigaScartata( _
                    oApp.Tr(Me, 128693117972187500, "ATTENZIONE! Riga |" & NTSCStr(dtrT("ec_riga")) & "|, articolo |" & NTSCStr(dtrT("ec_descr")).ToUpper & "| con prezzo negativo. Riga scartata dalla stampa dello scontrino.") _
                    )
            End If
            ' From here dQuant holds the absolute quantity, so a row with quantity -12 is tested
            ' as 12.
            dQuant = GeneraFileSarema_GetQta(dtrT)
            ' Quantities above 9999 are discarded, fractional ones such as 9999.5 included.
            If dQuant > 9999 Then
                dQuant = -1
                Return AvvisaRigaScartata( _
                        oApp.Tr(Me, 128693119386250000, "Attenzione! impossibile stampare su registratore di cassa quantità superiori a 9999 (quantità indicata nella riga |" & dtrT("ec_riga").ToString & "|: |" & NTSCDec(dtrT("ec_quant")).ToString(oApp.FormatQta) & "|). Questa riga verrà scartata dalla stampa.") _
                        )
            End If
            ' The multiplier check runs only when bEsponiValoreNetto is False; with it True, a row
            ' with ec_perqta 100 passes.
            If bEsponiValoreNetto = False Then
                If NTSCDec(dtrT("ec_perqta")) <> 1 Then
                    dQuant = -1
                    Return AvvisaRigaScartata( _
                        oApp.Tr(Me, 128693119764062500, "Attenzione! impossibile stampare su registratore di cassa prezzi con moltiplicatore diverso da 1 (moltiplicatore indicato nella riga |" & dtrT("ec_riga").ToString & "| : |" & dtrT("ec_perqta").ToString & "|). Questa riga verrà scartata dalla stampa.") _
                        )
                End If
            End If
            ' The price is compared in hundredths. 9999999.99 gives 999999999 and passes, while
            ' 10000000.00 gives 1000000000 and is discarded.
            If NTSCDec(dtrT("ec_preziva")) * 100 > 999999999 Then
                dQuant = -1
                Return AvvisaRigaScartata( _
                    oApp.Tr(Me, 128693121642812500, "Attenzione! impossibile stampare su registratore di cassa prezzi superiori a 9999999.99 (prezzo indicato nella riga |" & dtrT("ec_riga").ToString & "| : |" & ((NTSCDec(dtrT("ec_preziva")) * 100) / 100).ToString(oApp.FormatPrzUn) & "|). Questa riga verrà scartata dalla stampa.") _
                    )
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
        ' Reached only after an exception handled without rethrowing, so the caller stops.
        Return False
    End Function

    ''' <summary>
    ''' ec_umprz "S" selects ec_colli instead of ec_quant. Either value goes through ArrDbl with 3
    ''' and then Math.Abs, so the result is never negative. After a handled exception the function
    ''' returns 0.
    ''' </summary>
    Public Overridable Function GeneraFileSarema_GetQta(ByVal dtrT As DataRow) As Decimal
        Try
            If NTSCStr(dtrT("ec_umprz")) <> "S" Then
                Return Math.Abs(ArrDbl(NTSCDec(dtrT("ec_quant")), 3))
            End If
            Return Math.Abs(ArrDbl(NTSCDec(dtrT("ec_colli")), 3))
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes the receipt as command lines between OPNF and CLNF, one "PRNT,:" line per printed
    ''' text line, each ending with ";". Returns True once all lines are written, and False after a
    ''' handled exception.
    ''' </summary>
    Public Overridable Function GeneraFileSarema_StampaScontrinoNonFiscale(ByVal nMaxCharDesArt As Integer, ByVal w1 As StreamWriter) As Boolean
        Try
            Dim cDesArt As String
            Dim dtrT As DataRow
            w1.WriteLine("OPNF;")
            w1.WriteLine("PRNT,: ;")
            w1.WriteLine("PRNT,: ;")
            ' Rows whose ec_codart is 'D' are left out of the list.
            For Each dtrT In dttEc.Select("ec_codart <> 'D'")
                ' Quotes, commas and colons in the description become spaces, so they cannot mix
                ' with the comma and colon that frame each PRNT line.
                cDesArt = CStr(ArrDbl(NTSCDec(dtrT("ec_quant")), 3)) & " X " & NTSCStr(dtrT("ec_descr")).Replace("'", " ").Replace(",", " ").Replace("""", " ").Replace(":", " ")
                ' PadRight followed by Substring makes every line exactly nMaxCharDesArt wide.
                ' With 20, "2 X PANE INTEGRALE" (18 characters) gets two trailing spaces, while a
                ' longer text is cut at 20.
                w1.WriteLine("PRNT,:" & cDesArt.PadRight(nMaxCharDesArt).Substring(0, nMaxCharDesArt) & ";")
            Next
            w1.WriteLine("PRNT,: ;")
            ' Document references are written between blank lines, just before the receipt is
            ' closed.
            GeneraFileSarema_AggiungiRiferimentiDoc(w1, True, 0)
            w1.WriteLine("PRNT,: ;")
            w1.WriteLine("CLNF;")
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the receipt counts as printed and its data are stored. Returns False when
    ''' the register wrote an error, never signalled completion, or a record update failed.
    ''' </summary>
    Public Overridable Function VerificaScontrinoStampato(ByVal dttRegistratore As DataTable, _
                                                          ByVal dttDoc As DataTable) As Boolean
        Dim nTentativo As Integer = 0
        Dim cNumScontrinoRegis As String
        Dim dttmDataOraRegis As Decimal
        Dim dtDtScoReg As DateTime
        Dim nNumScoRegis As Integer
        Dim cNomeFileFineScontro As String
        Dim cNomeFileErrore As String
        Dim cNomeFileOut As String = ""
        Dim cMsgErr As String = ""
        Dim bScontrinoStampatoCorrettamente As Boolean = False
        Dim stmTemp As StreamReader
        Try
            ' A value of zero or less skips waiting and file checks entirely, so numbering falls
            ' to the progressive branch.
            If lMillisecondiAttesaScontrino > 0 Then
                With dttRegistratore.Rows(0)
                    ' All three names sit in tb_dirfile and are derived from the uppercased data
                    ' file name, with SR_DATI replaced by FINESCO, SR_ERR or SR_OUT.
                    cNomeFileFineScontro = NTSCStr(.Item("tb_dirfile")) & "\" & NTSCStr(.Item("tb_sanomefile")).ToUpper.Replace("SR_DATI", "FINESCO")
                    cNomeFileErrore = NTSCStr(.Item("tb_dirfile")) & "\" & NTSCStr(.Item("tb_sanomefile")).ToUpper.Replace("SR_DATI", "SR_ERR")
                    cNomeFileOut = NTSCStr(.Item("tb_dirfile")) & "\" & NTSCStr(.Item("tb_sanomefile")).ToUpper.Replace("SR_DATI", "SR_OUT")
                End With
                ' The loop runs lMillisecondiAttesaScontrino + 1 times with a 10 ms sleep each, so
                ' the wait is about ten times the configured value: 300 gives up to 301 checks,
                ' roughly 3 seconds.
                For nTentativo = 0 To lMillisecondiAttesaScontrino
                    If File.Exists(cNomeFileFineScontro) Then
                        bScontrinoStampatoCorrettamente = True
                        Exit For
                    End If
                    System.Threading.Thread.Sleep(10)
                Next
                If bScontrinoStampatoCorrettamente Then
                    ' The end file alone does not mean success; an error file beside it means the
                    ' receipt failed.
                    If File.Exists(cNomeFileErrore) Then
                        stmTemp = New StreamReader(cNomeFileErrore)
                        cMsgErr = stmTemp.ReadToEnd
                        stmTemp.Close()
                        ' Renaming with a date-time suffix keeps the error text, and the same file
                        ' is not found again when the next receipt is checked.
                        File.Move(cNomeFileErrore, cNomeFileErrore & "_" _
                                    & Now.Year & strSuffisso00(Now.Month) & strSuffisso00(Now.Day) _
                                    & "_" _
                                    & strSuffisso00(Now.Hour) & strSuffisso00(Now.Minute) & strSuffisso00(Now.Second))
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130264931410554307, "Lo scontrino non è stato stampato a causa dell'errore:") & vbCrLf & cMsgErr))
                        Return False
                    End If
                Else
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130264931410554306, "Scontrino non stampato." & vbCrLf & "Il programma WPOS non sembra essere attivo.")))
                    Return False
                End If
            End If
            ' cNomeFileOut is filled only when waiting is enabled, hence the repeated test.
            If lMillisecondiAttesaScontrino > 0 AndAlso File.Exists(cNomeFileOut) Then
                Using stmRiepilogatorio As New StreamReader(cNomeFileOut)
                Dim cRig As String
                Dim regExpTemp As Text.RegularExpressions.Match
                While Not stmRiepilogatorio.EndOfStream
                    cRig = stmRiepilogatorio.ReadLine
                    ' TIME and DATE lines are matched case-insensitively at line start, and other
                    ' lines are ignored. Values not found keep their defaults: 0 for time and
                    ' number, and Date.MinValue for the date.
                    If cRig.StartsWith("TIME", StringComparison.CurrentCultureIgnoreCase) Then
                        regExpTemp = Text.RegularExpressions.Regex.Match(cRig, "[0-9]+:[0-9][0-9]", Text.RegularExpressions.RegexOptions.IgnoreCase)
                        If regExpTemp.Success Then
                            ' A match such as 14:35 is passed to NTSCDec as "14,35".
                            dttmDataOraRegis = NTSCDec(regExpTemp.Value.Replace(":", ","))
                        End If
                    ElseIf cRig.StartsWith("DATE", StringComparison.CurrentCultureIgnoreCase) Then
                        regExpTemp = Text.RegularExpressions.Regex.Match(cRig, "([0-9]+)[/-]([0-9]+)[/-]([0-9]+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
                        If regExpTemp.Success Then
                            ' Date order is chosen by digit count. A third group longer than two
                            ' digits gives day, month, year; a long first group gives year, month,
                            ' day. Otherwise the order is day, month and a two-digit year plus
                            ' 2000, so 25 becomes 2025.
                            If regExpTemp.Groups(3).Value.Length > 2 Then
                                dtDtScoReg = New Date(NTSCInt(regExpTemp.Groups(3).Value), NTSCInt(regExpTemp.Groups(2).Value), NTSCInt(regExpTemp.Groups(1).Value))
                            ElseIf regExpTemp.Groups(1).Value.Length > 2 Then
                                dtDtScoReg = New Date(NTSCInt(regExpTemp.Groups(1).Value), NTSCInt(regExpTemp.Groups(2).Value), NTSCInt(regExpTemp.Groups(3).Value))
                            Else
                                dtDtScoReg = New Date(NTSCInt(regExpTemp.Groups(3).Value) + 2000, NTSCInt(regExpTemp.Groups(2).Value), NTSCInt(regExpTemp.Groups(1).Value))
                            End If
                        End If
                        ' The receipt number comes from the same DATE line; the "." in the pattern
                        ' matches any character after N.
                        regExpTemp = Text.RegularExpressions.Regex.Match(cRig, "N.\s*([0-9]+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
                        If regExpTemp.Success Then
                            nNumScoRegis = NTSCInt(regExpTemp.Groups(1).Value)
                        End If
                    End If
                End While
                stmRiepilogatorio.Close()
                End Using
                ' If this update returns False, the check ends with False.
                If Not oCldGsre.AggiornaDataNumeroSco(Me.strDittaCorrente, dttDoc.Rows(0), dtDtScoReg, dttmDataOraRegis, nNumScoRegis) Then
                    Return False
                End If
            Else
                ' Without the output file, the register code, cut to 20 characters, is used as the
                ' "GV" numbering key.
                cNumScontrinoRegis = NTSCStr(dttPC.Rows(0)("tb_codrepc"))
                If cNumScontrinoRegis.Length > 20 Then
                    cNumScontrinoRegis = cNumScontrinoRegis.Substring(0, 20)
                End If
                Dim nProgr As Integer
                ' LegNuma supplies the year that AggNuma needs to advance the progressive, and
                ' nProgr is then stored on the document.
                Dim nAnnoProgrDoc As Integer = oCldGsre.LegNuma(Me.strDittaCorrente, "GV", cNumScontrinoRegis, 0, True)
                nProgr = oCldGsre.AggNuma(Me.strDittaCorrente, "GV", cNumScontrinoRegis, 0, nAnnoProgrDoc, True, False, cMsgErr, Nothing)
                ' A numbering error is only shown; the method still returns True without storing a
                ' number.
                If cMsgErr <> "" Then
                    ThrowRemoteEvent(New NTSEventArgs("", cMsgErr))
                Else
                    If Not oCldGsre.AggiornaNumSco(Me.strDittaCorrente, dttDoc.Rows(0), nProgr) Then
                        Return False
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    
End Class
