' Logs a print run by copying the SR_DATI file into a per-day folder under the application
' directory. It then appends the document rows held in memory and the same rows reloaded from the
' database, so the two sets can be compared in one file. A helper writes one formatted line per
' row for both sets. A separate function creates the semaphore file only when bRigaAggiuntaSarema
' is set. Every method either throws NTSException or raises a remote event, as GestErrorCallThrow
' decides.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD

Partial Public Class CLEREGSRE
    Inherits CLERECORE

    '-------------------------------------------------------
    '-------------------------------------------------------
    '----------------------------------------------------------------

    Public Overridable Sub GeneraFileSarema_LogStampaScontrino(ByVal strSRDATI As String)
        Dim strDir As String
        Dim strFileDaVerificare As String

        Dim dttRighe As DataTable
        Dim swFileLog As StreamWriter

        ' The path is built before the bLogStampaScontrino check, with one folder each for year,
        ' two-digit month and two-digit day, so month 3 and day 5 become folders 03 and 05.
        strDir = String.Concat(oApp.AscDir, "\Log_Scontrini\", Now().Year, "\", Now().Month.ToString("00"), "\", Now().Day.ToString("00"))
        Try
            '***************************************************************************************************************
            If bLogStampaScontrino = False Then Exit Sub

            ' CreateDirectory also creates any missing parent levels, so a new year or month needs
            ' no separate step.
            If Directory.Exists(strDir) = False Then
                Directory.CreateDirectory(strDir)
            End If
            '*****************************************************************************
            strFileDaVerificare = String.Concat(strDir, "\SR_DATI_", NTSCStr(dttEt.Rows(0)("et_tipork")), "_", NTSCInt(dttEt.Rows(0)("et_anno")), "_", NTSCStr(dttEt.Rows(0)("et_serie")), "_", NTSCInt(dttEt.Rows(0)("et_numcom")).ToString("000000000"), ".txt")
            '--- Copio il file
            File.Copy(strSRDATI, strFileDaVerificare, True)
            '---
            swFileLog = New StreamWriter(strFileDaVerificare, True)
            ' The writer opens in append mode on the copy, so the copied SR_DATI content stays
            ' first and the in-memory rows from dttEc follow it.
            GeneraFileSarema_LogStampaScontrino_ScriviRigheDocumento(dttEc, swFileLog, oApp.Tr(Me, 130492969159996327, "----- Dati in memoria -----"))
            ' The reload uses the type, year, series and number from the first row of dttEt, so
            ' dttEt must hold at least one row.
            dttRighe = oCldGsre.CaricaRigheDocumento(strDittaCorrente, NTSCStr(dttEt.Rows(0)("et_tipork")), NTSCInt(dttEt.Rows(0)("et_anno")), NTSCStr(dttEt.Rows(0)("et_serie")), NTSCInt(dttEt.Rows(0)("et_numcom")))
            ' Database columns carry the mm_ prefix; renaming them to ec_ lets the same writer
            ' read both tables by the same column names.
            Call CambiaPrefissoCampiDatatable(dttRighe, "Tab1", "Tab1", "mm_", "ec_")
            GeneraFileSarema_LogStampaScontrino_ScriviRigheDocumento(dttRighe, swFileLog, oApp.Tr(Me, 130492969263102994, "----- Dati sul database -----"))
            swFileLog.Flush()
            swFileLog.Close()

        Catch ex As Exception
            ' If the failure came before the writer was opened, swFileLog is still Nothing and
            ' nothing is closed.
            If Not swFileLog Is Nothing Then swFileLog.Close()
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub
    '-----------------------------------------
    Public Overridable Sub GeneraFileSarema_LogStampaScontrino_ScriviRigheDocumento(ByVal dttRighe As DataTable, ByVal swWriter As StreamWriter, ByVal strTitolo As String)
        Dim drRigaDoc As DataRow
        Dim decPrz As Decimal, decScont1 As Decimal, decScont2 As Decimal, decScont3 As Decimal, decScontp As Decimal, decScontv As Decimal
        Dim decTmp As Decimal
        '------------------------------------------------------------
        Try

            swWriter.WriteLine()
            swWriter.WriteLine()

            swWriter.WriteLine(strTitolo)
            For Each drRigaDoc In dttRighe.Rows
                ' Every ec_ column named here must exist in the table, or the lookup throws into
                ' the catch below. Quantity uses FormatQta, price and value discount use
                ' FormatImporti, and the other discounts use FormatSconti.
                swWriter.WriteLine(String.Concat("Articolo: ", NTSCStr(drRigaDoc("ec_codart")), ", Descrizione: ", NTSCStr(drRigaDoc("ec_descr")), ", Quantità: ", NTSCDec(drRigaDoc("ec_quant")).ToString(oApp.FormatQta), ", Prezzo: ", NTSCDec(drRigaDoc("ec_preziva")).ToString(oApp.FormatImporti), ", Sconto 1: ", NTSCDec(drRigaDoc("ec_scont1")).ToString(oApp.FormatSconti), ", Sconto 2: ", NTSCDec(drRigaDoc("ec_scont2")).ToString(oApp.FormatSconti), ", Sconto 3: ", NTSCDec(drRigaDoc("ec_scont3")).ToString(oApp.FormatSconti), ", Sconto Promo: ", NTSCDec(drRigaDoc("ec_scontp")).ToString(oApp.FormatSconti), ", Sconto Valore: ", NTSCDec(drRigaDoc("ec_scontv")).ToString(oApp.FormatImporti), ", Stampa Riga: ", NTSCStr(drRigaDoc("ec_stasino"))))
            Next drRigaDoc


        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub
    '-------------------------------------------------------------------------------------------------
    Public Overridable Function GeneraFileSarema_CreaFileSemaforo(ByVal strPath As String, ByVal strIENomeFileSemaforoSarema As String) As Boolean
        Dim sw As StreamWriter
        Try
            ' The function returns True only when the semaphore is written. It returns False when
            ' the flag is off or the inner step fails.
            If bRigaAggiuntaSarema Then
                Try
                    ' strPath is concatenated directly with the file names, so it must end with a
                    ' separator. A blank tb_cfgstr3 copies SR_STARX.001 without overwrite, which
                    ' fails if the target already exists. Otherwise the configured text is
                    ' appended.
                    If NTSCStr(dttRegistratore.Rows(0)("tb_cfgstr3")).Trim = "" Then
                        File.Copy(String.Concat(strPath, "SR_STARX.001"), String.Concat(strPath, strIENomeFileSemaforoSarema))
                    Else
                        sw = New StreamWriter(String.Concat(strPath, strIENomeFileSemaforoSarema), True)
                        sw.Write(NTSCStr(dttRegistratore.Rows(0)("tb_cfgstr3")))
                        sw.Flush()
                        sw.Close()
                    End If
                Catch ex1 As Exception
                    ' Inner failures bypass GestError and are always raised as a remote event,
                    ' with the exception message after two line breaks.
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128693137477500000, String.Concat("Errore durante la rimonima del file |", UCase(strPath + "SR_STARX.001"), "| in |", UCase(String.Concat(strPath, strIENomeFileSemaforoSarema)), "|. ")) & vbNewLine & vbNewLine & ex1.Message))
                    Return False
                End Try
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130020268758419540, "La stampa dello scontrino è stata annullata perchè non erano presenti righe da stampare.")))
                Return False
            End If

            Return True

        Catch ex As Exception
            ' When the error is raised as an event instead of thrown, execution leaves the
            ' function without a Return, so the caller gets False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    '-------------------------------------------------------------------------------------------------

End Class
