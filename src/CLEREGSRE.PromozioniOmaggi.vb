' Promotion and gift handling for the register class (it inherits CLERECORE).
' CalcolaOmaggiDaPromozioni and AggiungiArticoliOmaggio each build an NTSPromozioni object, load
' it with this class's promotion, row, header and gift tables and settings, and hand it to the
' CLELBMENU held in oCleComm, which does the work. CheckCompatScontiPromo runs on a discount
' column change and may force the proposed value to 0. The three logging methods share one guard,
' so all of them skip together when bInImportaDaFile is set or bLogPromo is off. Each method with
' a Try block sends exceptions through GestError.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.String
Imports System.Math
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_DATA

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    '------------------------------------------------------------------------------
    ' CalcolaOmaggiDaPromozioni
    '------------------------------------------------------------------------------
    Public Overridable Function CalcolaOmaggiDaPromozioni() As Boolean
        ' Declared outside the Try so the Finally block can clear it.
        Dim oPromo As NTSPromozioni = Nothing
        Try
            oPromo = IstanziaNTSPromozioni()
            With oPromo
                .dttPromo = dttPromo
                .dsPromoOmaggi = dsPromoOmaggi
                .dttEc = dttEc
                .dttEt = dttEt
                .dttOmaggi = dttOmaggi
                .Parametri.strDitta = strDittaCorrente
                .Parametri.bDaGPV = True
                ' Reads the first row of dttPC, so an empty table throws here and the method ends
                ' in the Catch block.
                .Parametri.strCodRepc = NTSCStr(dttPC.Rows(0).Item("tb_codrepc"))
                .Parametri.strPromoNoStornoResi = strPromoNoStornoResi
                .Parametri.nPeacIvainc = nPeacIvainc
                .Parametri.strStampaRigaOmaggi = strStampaRigaOmaggi
                .Parametri.lCodivaOmaggi = lCodivaOmaggi
                .Parametri.strOmaggiDesel = strOmaggiDesel
                Dim dttPers As DataTable = New DataTable
                ' If the custom setting is found, its val column supplies the footer-discount
                ' reason code.
                If LeggiPers("RetailCausalePromoScontiPiede", dttPers) Then
                    .Parametri.lCausaleScontiPiede = NTSCInt(dttPers.Rows(0).Item("val"))
                End If
                ' Falls back to the class field when the setting is missing or reads as 0.
                If .Parametri.lCausaleScontiPiede = 0 Then .Parametri.lCausaleScontiPiede = lCausaleScontiPiede
            End With
            'Sto chiamando dal client(GPV)
            DirectCast(oCleComm, CLELBMENU).CalcolaOmaggiDaPromozioni(oPromo)
            ' Returns True whatever the CLELBMENU call does. If oCleComm is not a CLELBMENU,
            ' DirectCast throws and control goes to the Catch block.
            Return True
        Catch Err As System.Exception
            ' If GestErrorCallThrow is true, the error is rethrown as NTSException. Otherwise a
            ' remote event is raised and the function returns the default Boolean, False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        Finally
            oPromo = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the row's article to get its discount class (ar_clascon). It then passes that class
    ''' with nClscan to SettaCondCommerciali, which recomputes the commercial conditions of the
    ''' given row. If the lookup leaves dttLocal empty, Rows(0) throws and the method returns False
    ''' through the Catch block.
    ''' </summary>
    Public Overridable Function RicalcolaScontoAnnullato(ByRef dtrEcRow As DataRow) As Boolean
        Dim dttLocal As DataTable = New DataTable

        Try
            ValidaCodiceArticolo(NTSCStr(dtrEcRow("ec_codart")), "", dttLocal)
            SettaCondCommerciali(False, True, False, dtrEcRow, NTSCInt(dttLocal.Rows(0).Item("ar_clascon")), nClscan, 0, False)
            Return True

        Catch Err As System.Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' <summary>
    ''' Uses the same setup as CalcolaOmaggiDaPromozioni, but also sets the flags bNonValidare and
    ''' bInCalcoloPromo for the duration of the CLELBMENU call.
    ''' </summary>
    Public Overridable Function AggiungiArticoliOmaggio() As Boolean
        Try
            Dim oPromo As NTSPromozioni = IstanziaNTSPromozioni()
            With oPromo
                .dttPromo = dttPromo
                .dsPromoOmaggi = dsPromoOmaggi
                .dttEc = dttEc
                .dttEt = dttEt
                .dttOmaggi = dttOmaggi
                .Parametri.strDitta = strDittaCorrente
                .Parametri.bDaGPV = True
                .Parametri.strCodRepc = NTSCStr(dttPC.Rows(0).Item("tb_codrepc"))
                .Parametri.strPromoNoStornoResi = strPromoNoStornoResi
                .Parametri.nPeacIvainc = nPeacIvainc
                .Parametri.strStampaRigaOmaggi = strStampaRigaOmaggi
                .Parametri.lCodivaOmaggi = lCodivaOmaggi
                .Parametri.strOmaggiDesel = strOmaggiDesel
                Dim dttPers As DataTable = New DataTable
                If LeggiPers("RetailCausalePromoScontiPiede", dttPers) Then
                    .Parametri.lCausaleScontiPiede = NTSCInt(dttPers.Rows(0).Item("val"))
                End If
                If .Parametri.lCausaleScontiPiede = 0 Then .Parametri.lCausaleScontiPiede = lCausaleScontiPiede
            End With
            ' The flags are raised only after the object is configured. Either way, the Finally
            ' block sets both back to False, even when setup or the call fails.
            bNonValidare = True
            bInCalcoloPromo = True
            DirectCast(oCleComm, CLELBMENU).AggiungiArticoliOmaggio(oPromo)
            Return True
        Catch Err As System.Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        Finally
            bNonValidare = False
            bInCalcoloPromo = False
        End Try
    End Function

    ''' <summary>
    ''' Gets the change event for an ec row column. Returns True unless an error is caught, in which
    ''' case it returns False.
    ''' </summary>
    Public Overridable Function CheckCompatScontiPromo(ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim row() As DataRow
        Dim value As Decimal
        Try

            ' Any xxo_gift value other than "N" zeroes the proposed value, whichever column is
            ' changing.
            If Not (NTSCStr(e.Row("xxo_gift")) = "N") Then e.ProposedValue = 0
            ' The promotion compatibility check runs only with bModGPE set and a non-zero first
            ' promotion code on the row.
            If bModGPE Then
                With e.Row

                    If NTSCInt(.Item("ec_codrepr1")) <> 0 Then

                        ' value starts at 100 and is multiplied by (100 - each discount)/100,
                        ' with the proposed value in place of the changing column. The later
                        ' 100 - value leaves the combined discount. For example,
                        ' scont1 = 10, scont2 = 20 and the rest 0 give 72, then 28. A
                        ' column outside ec_scont1..6 leaves value at 100, so it becomes 0.
                        value = 100
                        Select Case e.Column.ColumnName
                            Case "ec_scont1"
                                value = value * (100 - NTSCDec(e.ProposedValue)) / 100 * (100 - NTSCDec(e.Row("ec_scont2"))) / 100 * (100 - NTSCDec(e.Row("ec_scont3"))) / 100 * (100 - NTSCDec(e.Row("ec_scont4"))) / 100 * (100 - NTSCDec(e.Row("ec_scont5"))) / 100 * (100 - NTSCDec(e.Row("ec_scont6"))) / 100
                            Case "ec_scont2"
                                value = value * (100 - NTSCDec(e.Row("ec_scont1"))) / 100 * (100 - NTSCDec(e.ProposedValue)) / 100 * (100 - NTSCDec(e.Row("ec_scont3"))) / 100 * (100 - NTSCDec(e.Row("ec_scont4"))) / 100 * (100 - NTSCDec(e.Row("ec_scont5"))) / 100 * (100 - NTSCDec(e.Row("ec_scont6"))) / 100
                            Case "ec_scont3"
                                value = value * (100 - NTSCDec(e.Row("ec_scont1"))) / 100 * (100 - NTSCDec(e.Row("ec_scont2"))) / 100 * (100 - NTSCDec(e.ProposedValue)) / 100 * (100 - NTSCDec(e.Row("ec_scont4"))) / 100 * (100 - NTSCDec(e.Row("ec_scont5"))) / 100 * (100 - NTSCDec(e.Row("ec_scont6"))) / 100
                            Case "ec_scont4"
                                value = value * (100 - NTSCDec(e.Row("ec_scont1"))) / 100 * (100 - NTSCDec(e.Row("ec_scont2"))) / 100 * (100 - NTSCDec(e.Row("ec_scont3"))) / 100 * (100 - NTSCDec(e.ProposedValue)) / 100 * (100 - NTSCDec(e.Row("ec_scont5"))) / 100 * (100 - NTSCDec(e.Row("ec_scont6"))) / 100
                            Case "ec_scont5"
                                value = value * (100 - NTSCDec(e.Row("ec_scont1"))) / 100 * (100 - NTSCDec(e.Row("ec_scont2"))) / 100 * (100 - NTSCDec(e.Row("ec_scont3"))) / 100 * (100 - NTSCDec(e.Row("ec_scont4"))) / 100 * (100 - NTSCDec(e.ProposedValue)) / 100 * (100 - NTSCDec(e.Row("ec_scont6"))) / 100
                            Case "ec_scont6"
                                value = value * (100 - NTSCDec(e.Row("ec_scont1"))) / 100 * (100 - NTSCDec(e.Row("ec_scont2"))) / 100 * (100 - NTSCDec(e.Row("ec_scont3"))) / 100 * (100 - NTSCDec(e.Row("ec_scont4"))) / 100 * (100 - NTSCDec(e.Row("ec_scont5"))) / 100 * (100 - NTSCDec(e.ProposedValue)) / 100

                        End Select

                        value = 100 - value
                        ' Looks for promotions in dttPromo that match any of the row's six
                        ' promotion codes and have tb_flnosconti = 'S'. A promotion qualifies if
                        ' tb_flscontsup = 'N', or if tb_flscontsup = 'S', tb_tipopr = 'P' and the
                        ' row's ec_scontp exceeds the combined discount. With a combined discount
                        ' of 28, ec_scontp 30 qualifies and ec_scontp 25 does not. Codes that are
                        ' 0 still take part as tb_codrepr = 0.
                        row = (dttPromo.Select("(tb_codrepr = " & NTSCInt(.Item("ec_codrepr1")) & " OR tb_codrepr = " & NTSCInt(.Item("ec_codrepr2")) & " OR tb_codrepr = " & NTSCInt(.Item("ec_codrepr3")) & " OR tb_codrepr = " & NTSCInt(.Item("ec_codrepr4")) & " OR tb_codrepr = " & NTSCInt(.Item("ec_codrepr5")) & " OR tb_codrepr = " & NTSCInt(.Item("ec_codrepr6")) & ") AND tb_flnosconti = 'S' AND (tb_flscontsup = 'N' OR  (tb_flscontsup = 'S' AND tb_tipopr = 'P' AND " & CDblSQL(NTSCDec(.Item("ec_scontp"))) & " > " & CDblSQL(value) & "))"))
                        ' One matching promotion is enough to reject the new discount.
                        If row.Length > 0 Then e.ProposedValue = 0
                    End If

                End With
            End If

            Return True

        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    'Procedure per il log degli errori nel calcolo delle promozioni
    Public Overridable Function AvvioLogPromozioni() As Boolean
        Try
            ' Skips logging during file import or when promotion logging is off, and still reports
            ' success.
            If bInImportaDaFile Or Not bLogPromo Then Return True
            ' Opens the log file Retail_CalcolaPromozioni.txt with a description. LogPromozioni
            ' and StopLogPromozioni pass the same guard and write to it and close it.
            LogStart("Retail_CalcolaPromozioni.txt", "Calcolo delle promozioni nel retail", True)
            Return True
        Catch Err As System.Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    Public Overridable Function LogPromozioni(ByVal strDescr As String) As Boolean
        Try
            If bInImportaDaFile Or Not bLogPromo Then Return True
            ' Writes one entry. The guard matches AvvioLogPromozioni, so no write is attempted
            ' when the log was not started for that reason.
            LogWrite(strDescr, False)
            Return True
        Catch Err As System.Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    Public Overridable Function StopLogPromozioni() As Boolean
        Try
            If bInImportaDaFile Or Not bLogPromo Then Return True
            ' Closes the log opened by AvvioLogPromozioni under the same skip conditions.
            LogStop(True)
            Return True
        Catch Err As System.Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    Public Overridable Function FileRegcassa() As Boolean
        ' The parameterless overload delegates to the two-argument FileRegcassa with True and
        ' False.
        Return FileRegcassa(True, False)
    End Function

End Class
