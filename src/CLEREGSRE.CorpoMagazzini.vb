' Validation handlers for the body (CORPO) rows of CLEREGSRE that run before a column change is
' committed, each named after the column it checks. Each one inspects e.ProposedValue, then either
' accepts it, fills the matching xxo_ display column, or overwrites the proposal with a fallback
' value and raises a message through ThrowRemoteEvent. Lookups go through oCldGsre.ValCodiceDb,
' ValCodice or GetTabmagaRow for the current company. Every handler shares one catch pattern:
' GestErrorCallThrow decides between rethrowing as NTSException and reporting through a remote
' event, and in the reporting case the function ends without a Return and so yields False.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports System.Data
Imports SytaVan.CLDUTIL
Imports SytaVan.CLDERIDE
Imports System.Linq
Imports SytaVan.CLDCOST
Imports SytaVan.CLERECA


Partial Public Class CLEREGSRE
    Inherits CLERECORE

    Public Overridable Function BeforeColUpdate_CORPO_ec_codcfam(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
      Dim strTmp As String = ""
      Dim dttTmp As DataTable
      Try
        ' A blank family code is stored as a single space and accepted without any lookup.
        If NTSCStr(e.ProposedValue).Trim = "" Then
          e.ProposedValue = " "
          Return True
        End If
        dttTmp = Nothing
        ' On success, ValCodiceDb's text output in strTmp is shown in xxo_codcfam. On failure the
        ' user is warned but the proposed code is still kept.
        If oCldGsre.ValCodiceDb(NTSCStr(e.ProposedValue), strDittaCorrente, "TABCFAM", "S", strTmp, dttTmp, "", "", "") Then
          e.Row!xxo_codcfam = strTmp
        Else
          ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129404394714451528, "Codice famiglia '|" & e.ProposedValue.ToString & "|' non corretto")))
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

    Public Overridable Function BeforeColUpdate_CORPO_ec_codclie(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
      Dim strTmp As String = ""
      Dim dttTmp As DataTable
      Try
        ' Zero, including any value NTSCInt turns into 0, means no customer: the display column is
        ' cleared and no lookup runs.
        If NTSCInt(e.ProposedValue) = 0 Then
          e.Row!xxo_codclie = ""
          Return True
        End If
        dttTmp = Nothing
        If oCldGsre.ValCodiceDb(NTSCStr(e.ProposedValue), strDittaCorrente, "ANAGRAC", "N", strTmp, dttTmp, "", "", "") Then
          e.Row!xxo_codclie = strTmp
        Else
          ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129404394745522194, "Codice cliente '|" & e.ProposedValue.ToString & "|' non corretto")))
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

    Public Overridable Function BeforeColUpdate_CORPO_ec_stasino(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
      Dim strTmp As String
      Try
        strTmp = e.ProposedValue.ToString
        ' Only the N and B states are checked. For example, quantity 2 with price 10 turns a
        ' proposed "N" into "S", while quantity 0 with any price keeps "N".
        If strTmp = "N" OrElse strTmp = "B" Then
          If NTSCDec(e.Row!ec_quant) <> 0 AndAlso NTSCDec(e.Row!ec_prezzo) <> 0 Then
            e.ProposedValue = "S"
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129404388592655414, "Una riga da non stampare deve contenere prezzo o quantità pari a 0.")))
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

    Public Overridable Function BeforeColUpdate_CORPO_ec_magaz(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
      Dim dtrMaga As DataRow
      Dim nCodstab As Integer
      Try
        If NTSCInt(e.ProposedValue) = 0 Then
          e.Row!xxo_magaz = ""
          Return True
        End If
        ' Needs at least one row in dttNegozio. If it is empty, the indexing throws and the catch
        ' block handles it.
        nCodstab = NTSCInt(dttNegozio.Rows(0)!tb_codstab)
        dtrMaga = GetTabmagaRow(NTSCInt(e.ProposedValue))
        ' For an unknown warehouse the proposal is reverted to the current ec_magaz but execution
        ' continues, so the LEGGIDISP event below is still raised, carrying the restored code.
        If dtrMaga Is Nothing Then
          ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127989789983750000, "Codice magazzino |" & NTSCInt(e.ProposedValue) & "| non corretto")))
          e.ProposedValue = e.Row!ec_magaz
        Else
          ' A warehouse that belongs to another establishment is rejected outright: the value is
          ' restored and False is returned, so no LEGGIDISP event follows.
          If NTSCInt(dtrMaga!tb_codstab) <> nCodstab Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129787834596423855, "Il magazzino |" & NTSCInt(e.ProposedValue) & "| non appartiene a questo negozio.")))
            e.ProposedValue = e.Row!ec_magaz
            Return False
          End If
          e.Row!xxo_magaz = NTSCStr(dtrMaga!tb_desmaga)
        End If
        ' Builds a command event rather than a message: the article code, the warehouse code,
        ' ec_fase and ec_commeca are joined with § after the LEGGIDISP: prefix. The message text
        ' is left empty.
        ThrowRemoteEvent(New NTSEventArgs("LEGGIDISP:" & NTSCStr(e.Row!ec_codart) & "§" & NTSCStr(e.ProposedValue) & "§" & NTSCStr(e.Row!ec_fase) & "§" & NTSCStr(e.Row!ec_commeca), ""))
        Return True
      Catch ex As Exception
        If GestErrorCallThrow() Then
          Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        Else
          ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End If
      End Try
    End Function

    Public Overridable Function BeforeColUpdate_CORPO_ec_magaz2(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
      Dim dtrMaga As DataRow
      Try
        ' Same flow as ec_magaz but without the establishment check and without the LEGGIDISP
        ' event.
        If NTSCInt(e.ProposedValue) = 0 Then
          e.Row!xxo_magaz2 = ""
          Return True
        End If
        dtrMaga = GetTabmagaRow(NTSCInt(e.ProposedValue))
        If dtrMaga Is Nothing Then
          ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127989790414531250, "Codice magazzino 2 |" & NTSCStr(e.ProposedValue) & "| non corretto")))
          e.ProposedValue = e.Row!ec_magaz2
        Else
          e.Row!xxo_magaz2 = NTSCStr(dtrMaga!tb_desmaga)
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

    Public Overridable Function BeforeColUpdate_CORPO_ec_provv(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
      Try
        ' The range check is skipped entirely when ec_flstat is "S".
        If e.Row!ec_flstat.ToString <> "S" Then
          ' Both bounds are inclusive. A proposal of 150 is replaced by the current ec_provv,
          ' while -100 and 100 are accepted.
          If NTSCDec(e.ProposedValue) < -100 Or NTSCDec(e.ProposedValue) > 100 Then
            e.ProposedValue = e.Row!ec_provv
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222094375000, "Nel campo 'Provvigione' il valore ammesso deve essere un numero compreso tra -100 e 100")))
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

    Public Overridable Function BeforeColUpdate_CORPO_ec_provv2(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
      Try
        If e.Row!ec_flstat.ToString <> "S" Then
          ' Same rule as ec_provv, with ec_provv2 as the fallback value.
          If NTSCDec(e.ProposedValue) < -100 Or NTSCDec(e.ProposedValue) > 100 Then
            e.ProposedValue = e.Row!ec_provv2
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222095000000, "Nel campo 'Provvigione 2' il valore ammesso deve essere un numero compreso tra -100 e 100")))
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

    Public Overridable Function BeforeColUpdate_CORPO_ec_commeca(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
      Dim dttTmp As New DataTable
      Dim strTmp As String = ""
      Try
        If NTSCInt(e.ProposedValue) = 0 Then
          e.Row!xxo_commeca = ""
          Return True
        End If
        ' An unknown job code is reported, but the proposed value is still kept, and xxo_commeca
        ' keeps whatever it held before.
        If oCldGsre.ValCodiceDb(NTSCStr(e.ProposedValue), strDittaCorrente, "COMMESS", "N", strTmp, dttTmp, "", "", "") Then
          e.Row!xxo_commeca = strTmp
        Else
          ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129404385827186664, "Commessa '|" & e.ProposedValue.ToString & "|' non corretta")))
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

    Public Overridable Function BeforeColUpdate_CORPO_ec_subcommeca(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
      Dim dttTmp As New DataTable
      Try
        ' An empty code is normalised to a single space, which is treated as no sub-job and skips
        ' validation.
        If NTSCStr(e.ProposedValue) = "" Then e.ProposedValue = " "
        If NTSCStr(e.ProposedValue) <> " " Then
          ' The row's current ec_commeca is passed as an extra argument. Validity is judged by
          ' whether dttTmp came back with rows, not by the call's return value, and a miss resets
          ' the field to blank.
          oCldGsre.ValCodiceDb(NTSCStr(e.ProposedValue), strDittaCorrente, "SUBCOMM", "S", "", dttTmp, e.Row!ec_commeca.ToString, "", "")
          If dttTmp.Rows.Count = 0 Then
            e.ProposedValue = " "
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128740036550085000, "Codice sottocommessa inesistente")))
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

    Public Overridable Function BeforeColUpdate_CORPO_ec_causale(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
      Dim dttTmp As New DataTable
      Try
        ' ValCodice handles the lookup for table CAUM, the xxo_causale display column and the
        ' error text. The linked fields are touched only when it succeeds and returns a row.
        If ValCodice(e, "CAUM", "xxo_causale", oApp.Tr(Me, 129745651088717353, "Codice CAUSALE DI MAGAZZINO |" & NTSCStr(e.ProposedValue) & "| non corretto"), "N", dttTmp) Then
          If dttTmp.Rows.Count > 0 Then
            ' Copies tb_esist from the causale row into xxo_esist.
            e.Row!xxo_esist = NTSCInt(dttTmp.Rows(0)!tb_esist)
            ' A tb_causec of 0 clears both the second causale and the second warehouse. Any other
            ' value, for example 5, becomes ec_causale2 and leaves ec_magaz2 unchanged.
            If NTSCInt(dttTmp.Rows(0)!tb_causec) = 0 Then
              e.Row!ec_causale2 = 0
              e.Row!ec_magaz2 = 0
            Else
              e.Row!ec_causale2 = NTSCInt(dttTmp.Rows(0)!tb_causec)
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

    Public Overridable Function BeforeColUpdate_CORPO_ec_causale2(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
      Dim dttTmp As New DataTable
      Try
        ' The result of ValCodice is ignored here. xxo_esist2 is updated only if the lookup left a
        ' row in dttTmp.
        ValCodice(e, "CAUM", "xxo_causale2", oApp.Tr(Me, 129745654782818729, "Codice CAUSALE DI MAGAZZINO |" & NTSCStr(e.ProposedValue) & "| non corretto"), "N", dttTmp)
        If dttTmp.Rows.Count > 0 Then e.Row!xxo_esist2 = NTSCInt(dttTmp.Rows(0)!tb_esist)
        Return True
      Catch ex As Exception
        If GestErrorCallThrow() Then
          Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        Else
          ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End If
      End Try
    End Function

    Public Overridable Function BeforeColUpdate_CORPO_ec_tctaglia(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
      Dim dttTmp As New DataTable
      Dim i As Integer
      Try
        ' An empty size is normalised to a single space before any check.
        If e.ProposedValue.ToString = "" Then e.ProposedValue = " "
        ' A size cannot be set before the article: the field is blanked, False is returned and the
        ' previous value is not restored.
        If NTSCStr(e.Row!ec_codart).Trim = "" Then
          e.ProposedValue = " "
          ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129404393095624164, "Inserire prima il codice articolo")))
          Return False
        End If
        ' With no size table index on the row (0), any size is accepted.
        If NTSCInt(e.Row!ec_tcindtagl) = 0 Then Return True
        oCldGsre.ValCodiceDb(NTSCStr(e.Row!ec_tcindtagl), strDittaCorrente, "TABTAGL", "N", "", dttTmp, "", "", "")
        ' Compares the proposal with 24 columns of the first TABTAGL row, named tb_dest plus
        ' strSuffisso00(i) for i from 1 to 24. The first match accepts the value. If the lookup
        ' returns no row, Rows(0) throws into the catch block.
        For i = 1 To 24
          If NTSCStr(dttTmp.Rows(0)("tb_dest" & strSuffisso00(i))) = NTSCStr(e.ProposedValue) Then Return True
        Next
        ' No column matched: the user is warned and the previous ec_tctaglia is restored, but True
        ' is still returned.
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129515910310183138, "Codice taglia non valido")))
        e.ProposedValue = e.Row!ec_tctaglia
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
