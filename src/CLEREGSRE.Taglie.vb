' Holds helper routines that draw on state shared across the partial class: the current company
' code strDittaCorrente, the data object oCldGsre, the header table dttEt and the configured
' string strDescrLinguaRifAcc. They build a reference line in the right language for a linked
' document, list size codes from size-table rows as one-column DataTables, reset an access-rights
' table to one row, split a file path, and check whether a receipt number is stored for the
' current document. Every method handles exceptions the same way: GestError builds the message,
' which is rethrown as NTSException when GestErrorCallThrow allows, and otherwise is sent through
' ThrowRemoteEvent while the method returns a default value.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLDREGSRE
Imports SytaVan.CLDCLIFOR
Imports SytaVan.CLDEPARAM
Imports System.Math

Partial Public Class CLEREGSRE
	Inherits CLERECORE


    ''' <summary>
    ''' strDescr1 and strDescr2 are outputs, but both are left as the caller passed them when the
    ''' setting is blank or has no piece for nCodLing; in those cases no number or date is appended.
    ''' </summary>
    Public Overridable Function LeggiOpzioneRifAcc(ByRef strOuSerie2 As String, ByRef lOuNumdoc2 As Integer, ByRef dtOuDatdoc2 As Date, ByVal nCodLing As Integer, ByRef strDescr1 As String, ByRef strDescr2 As String) As Boolean

        Dim arrDescr() As String
        Dim bTrovata As Boolean
        Dim int As Integer
        Dim intPos As Integer

        Try

            'Decodifica la stringa ConfRirAcco ottenuta dalla lettura della riga di configurazione
            'In pratica consente la lettura del riferimento accontanmento nella lingua corretta
            If strDescrLinguaRifAcc.Trim = "" Then

                'Nessuna lingua specificata: restituisce il valore di default vuoto
                Return True

            Else

                'Spezza la stringa in pezzi partendo dal separatore ";" anteponendo a ciascun pezzo il codice lingua
                arrDescr = strDescrLinguaRifAcc.Split(";")

                'Condizione di uscita (il dato è stato trovato)
                bTrovata = False

                'Cicla su tutti i pezzi cercando la descrizione alla lingua
                For int = 0 To arrDescr.Length - 1
                    'Verifica se la lingua corrisponde (pezzi pari)
                    If int Mod 2 = 0 Then
                        'Trovata la lingua cercata: restituisce dopo questo pezzo
                        If NTSCInt(arrDescr(int)) = nCodLing Then
                            ' Pieces alternate between language code and text, so only even
                            ' indices are compared: for "1;Ricevuto;2;Received" with nCodLing 2,
                            ' index 2 matches and strDescr1 becomes "Received", the piece at index
                            ' 3.
                            bTrovata = True
                            'Descrizione alla lingua
                            If int + 1 < arrDescr.Length Then strDescr1 = arrDescr(int + 1)
                            Exit For
                        End If
                    End If
                Next int

                'Nessuna lingua corrispondente
                If bTrovata = False Then
                    ' Returning True here means a missing language is not an error, only an
                    ' unchanged result.
                    Return True
                End If
            End If

            'Formattazione del riferimento accontanmento (originariamente è fatto solo dell numero documento)
            If strOuSerie2 = " " Or strOuSerie2 = "" Then
                'Solo numero 
                strDescr1 = strDescr1 + " " & CStr(lOuNumdoc2) & " (" & CStr(dtOuDatdoc2) & ")"
            Else
                'Numero/Serie
                strDescr1 = strDescr1 + " " & CStr(lOuNumdoc2) & "/" & strOuSerie2 & " (" & CStr(dtOuDatdoc2) & ")"
            End If

            'Determina se c'è uno spazio su 40 per la data
            If Len(strDescr1) > 40 Then
                'E' necessario lo spezzamento
                intPos = InStr(1, strDescr1, " (")
                ' Over 40 characters the text is cut right after the space before the first " (",
                ' so strDescr1 keeps a trailing space and the date moves to strDescr2. Since the
                ' appended part always contains " (", intPos is never 0, but a description that
                ' itself contains " (" is cut at that earlier point.
                strDescr1 = Mid(strDescr1, 1, intPos)
                strDescr2 = "(" & CStr(dtOuDatdoc2) & ")"
            Else
                'Solo prima linea
                strDescr2 = ""
            End If

            Return True

        Catch Ex As Exception

            ' When the error is not rethrown, the function reaches its end without a Return and
            ' the caller receives False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Function
    ''' <summary>
    ''' Looks up the unit of measure for the article in the current company through oCleComm; an
    ''' error yields an empty string.
    ''' </summary>
    Public Overridable Function GetArticoUnMis(ByVal strCodart As String) As String
        Try

            GetArticoUnMis = oCleComm.TrovaArticoUnMis(strDittaCorrente, strCodart)

        Catch Ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me, "", oApp.InfoError, "", False)))
            GetArticoUnMis = ""

        End Try
    End Function
    Public Overridable Function GetArticoTaglie(ByVal lIndtagl As Integer) As DataTable
        Dim dttIn As New DataTable, dttReturn As New DataTable
        Dim str As Integer
        Try
            With oCldGsre
                ' A failed lookup returns Nothing. This is different from a found code with no
                ' row, which returns a table with the column but no rows.
                If Not .ValCodiceDb(NTSCStr(lIndtagl), strDittaCorrente, "TABTAGL", "N", "", dttIn, "", "", "") Then Return Nothing
                dttReturn.Columns.Add("tb_codtagl", GetType(String))
                If dttIn.Rows.Count > 0 Then
                    dttReturn.Rows.Add()
                    ' A single-space entry is always placed first, ahead of the real codes,
                    ' whenever a row was found.
                    dttReturn.Rows(dttReturn.Rows.Count - 1).Item("tb_codtagl") = " "
                    ' Only the first table row is read. It has 24 columns named "tb_dest" plus
                    ' strSuffisso00(n). Blank ones are skipped, and values are trimmed only for
                    ' the test, not when stored.
                    For str = 1 To 24
                        If NTSCStr(dttIn.Rows(0).Item("tb_dest" & strSuffisso00(str))).Trim <> "" Then
                            dttReturn.Rows.Add()
                            dttReturn.Rows(dttReturn.Rows.Count - 1).Item("tb_codtagl") = NTSCStr(dttIn.Rows(0).Item("tb_dest" & strSuffisso00(str)))
                        End If
                    Next
                End If
                Return dttReturn
            End With
        Catch Ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me, "", oApp.InfoError, "", False)))
            Return Nothing
        End Try
    End Function
    Public Overridable Function CaricaTaglie() As DataTable
        Dim dttIn As New DataTable, dttReturn As New DataTable
        Dim rowDitta As DataRow, str As Integer
        Try
            With oCldGsre

                'estrae TUTTE le taglie
                If Not .CaricaTaglie(strDittaCorrente, dttIn) Then Return Nothing

                'Processa le righe estratte
                dttReturn.Columns.Add("tb_codtagl")
                ' Unlike GetArticoTaglie, this reads every size row, adds no leading blank entry,
                ' and keeps duplicate codes found in different rows, in the order dttIn returns
                ' them.
                For Each rowDitta In dttIn.Rows
                    For str = 1 To 24
                        If NTSCStr(rowDitta.Item("tb_dest" & strSuffisso00(str))).Trim <> "" Then
                            dttReturn.Rows.Add(NTSCStr(rowDitta.Item("tb_dest" & strSuffisso00(str))))
                        End If
                    Next
                Next

                'ok
                Return dttReturn

            End With
        Catch Ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me, "", oApp.InfoError, "", False)))
            Return Nothing
        End Try
    End Function


    Public Overridable Function AnnullaAccconf(ByRef dttAcc As DataTable) As Boolean
        Try

            ' Leaves the table untouched when access-configuration handling is off or the table
            ' has no schema yet.
            If Not oApp.oGvar.bGestAccconf Then Return True
            If dttAcc.Columns.Count = 0 Then Return True
            ' Clear removes every existing row, so the caller's table ends with exactly one row.
            ' The named columns must already exist, or the assignment fails and the catch path
            ' runs.
            dttAcc.Clear()
            dttAcc.Rows.Add()
            dttAcc.Rows(0).Item("codditt") = strDittaCorrente
            dttAcc.Rows(0).Item("ac_progr") = 1
            ' The "*" values for role and series, zeros for the numeric filters and "S" on insert,
            ' view, modify and delete flags form the single row for the current user.
            dttAcc.Rows(0).Item("ac_ruolo") = "*"
            dttAcc.Rows(0).Item("ac_opnome") = oApp.User.Nome
            dttAcc.Rows(0).Item("ac_tipork") = 0
            dttAcc.Rows(0).Item("ac_serie") = "*"
            dttAcc.Rows(0).Item("ac_tipobf") = 0
            dttAcc.Rows(0).Item("ac_mmcausale") = 0
            dttAcc.Rows(0).Item("ac_magaz") = 0
            dttAcc.Rows(0).Item("ac_cgcausale") = 0
            dttAcc.Rows(0).Item("ac_ins") = "S"
            dttAcc.Rows(0).Item("ac_vis") = "S"
            dttAcc.Rows(0).Item("ac_mod") = "S"
            dttAcc.Rows(0).Item("ac_canc") = "S"
            Return True

        Catch Ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Function

    Public Overridable Sub SeparatePathAndFileName(ByVal FullPath As String, ByRef Path As String, ByRef FileName As String)

        Dim intLastSlash As Integer
        Dim intLastSlashes As Integer
        Dim bWasDiskname As Boolean

        Try

            intLastSlash = InStrRev(FullPath, "\")
            intLastSlashes = InStrRev(FullPath, "/")
            ' Whichever separator, backslash or slash, appears last decides the split.
            If intLastSlashes > intLastSlash Then intLastSlash = intLastSlashes
            intLastSlashes = InStrRev(FullPath, ":")
            ' A colon after every slash counts as a drive prefix and is kept in Path: "C:file.txt"
            ' gives Path "C:" and FileName "file.txt", while "C:\dir\a.txt" gives "C:\dir" and
            ' "a.txt".
            If intLastSlashes > intLastSlash Then
                intLastSlash = intLastSlashes
                bWasDiskname = True
            End If

            Select Case intLastSlash
                Case 0
                    ' With no separator the whole input is the file name and the process's current
                    ' directory stands in as the path.
                    Path = CurDir()
                    FileName = FullPath
                Case Else
                    If bWasDiskname Then
                        Path = Left(FullPath, intLastSlash)
                    Else
                        Path = Left(FullPath, intLastSlash - 1)
                    End If
                    ' A trailing separator, as in "C:\dir\", leaves FileName empty.
                    FileName = Mid(FullPath, intLastSlash + 1)
            End Select

        Catch Ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Sub

    Public Overridable Function CheckScontrinoStampato(ByRef dttScontrino As DataTable) As Boolean
        Try

            ' Needs dttEt to hold at least one row; its type, year, series and number identify the
            ' document whose receipt is queried.
            With dttEt.Rows(0)
                If Not oCldGsre.CheckScontrinoStampato(strDittaCorrente, NTSCStr(.Item("et_tipork")), NTSCInt(.Item("et_anno")), NTSCStr(.Item("et_serie")), NTSCInt(.Item("et_numcom")), dttScontrino) Then
                    Return False
                End If
            End With

            ' An empty result means no receipt record exists, which is reported as not printed
            ' rather than as an error.
            If dttScontrino.Rows.Count = 0 Then
                Return False
            End If

            ' Printed means the first returned row carries a receipt number above zero.
            Return NTSCInt(dttScontrino.Rows(0).Item("tm_numsco")) > 0

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

End Class
